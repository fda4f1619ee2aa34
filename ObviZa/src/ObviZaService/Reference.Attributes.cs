namespace ObviZa.SynchronizationService.ObviZaService {
    using System;
    using System.Diagnostics;
    using System.Xml.Serialization;
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiAttribute : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int attributeIdField;
        
        private bool attributeIdFieldSpecified;
        
        private scSoapApiMultilanguageText[] attributeNameField;
        
        private scSoapApiMultilanguageText[] attributeUnitField;
        
        private string attributeCodeField;
        
        private scSoapApiAttributeType attributeTypeField;
        
        private bool attributeTypeFieldSpecified;
        
        private scSoapApiAttributeValidator attributeValidatorField;
        
        private bool attributeValidatorFieldSpecified;
        
        private bool attributeIsFilterableField;
        
        private bool attributeIsFilterableFieldSpecified;
        
        private scSoapApiAttributeFilterWidget attributeFilterWidgetField;
        
        private bool attributeFilterWidgetFieldSpecified;
        
        private bool attributeFilterWidgetShowCountsField;
        
        private bool attributeFilterWidgetShowCountsFieldSpecified;
        
        private bool attributeFilterWidgetHideIrrelevantField;
        
        private bool attributeFilterWidgetHideIrrelevantFieldSpecified;
        
        private bool attributeIsSearchableField;
        
        private bool attributeIsSearchableFieldSpecified;
        
        private bool attributeIsComparableField;
        
        private bool attributeIsComparableFieldSpecified;
        
        private bool attributeApplyToAllProductsField;
        
        private bool attributeApplyToAllProductsFieldSpecified;
        
        private bool attributeShowAfterDescriptionField;
        
        private bool attributeShowAfterDescriptionFieldSpecified;
        
        private bool attributeShowInTabField;
        
        private bool attributeShowInTabFieldSpecified;
        
        private int attributeSortField;
        
        private bool attributeSortFieldSpecified;
        
        private string attributeCustomDataField;
        
        private scSoapApiAttributeSyncInfo attributeSyncInfoField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int AttributeId {
            get {
                return this.attributeIdField;
            }
            set {
                this.attributeIdField = value;
                this.RaisePropertyChanged("AttributeId");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeIdSpecified {
            get {
                return this.attributeIdFieldSpecified;
            }
            set {
                this.attributeIdFieldSpecified = value;
                this.RaisePropertyChanged("AttributeIdSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeName", Order=1)]
        public scSoapApiMultilanguageText[] AttributeName {
            get {
                return this.attributeNameField;
            }
            set {
                this.attributeNameField = value;
                this.RaisePropertyChanged("AttributeName");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeUnit", Order=2)]
        public scSoapApiMultilanguageText[] AttributeUnit {
            get {
                return this.attributeUnitField;
            }
            set {
                this.attributeUnitField = value;
                this.RaisePropertyChanged("AttributeUnit");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public string AttributeCode {
            get {
                return this.attributeCodeField;
            }
            set {
                this.attributeCodeField = value;
                this.RaisePropertyChanged("AttributeCode");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public scSoapApiAttributeType AttributeType {
            get {
                return this.attributeTypeField;
            }
            set {
                this.attributeTypeField = value;
                this.RaisePropertyChanged("AttributeType");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeTypeSpecified {
            get {
                return this.attributeTypeFieldSpecified;
            }
            set {
                this.attributeTypeFieldSpecified = value;
                this.RaisePropertyChanged("AttributeTypeSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public scSoapApiAttributeValidator AttributeValidator {
            get {
                return this.attributeValidatorField;
            }
            set {
                this.attributeValidatorField = value;
                this.RaisePropertyChanged("AttributeValidator");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeValidatorSpecified {
            get {
                return this.attributeValidatorFieldSpecified;
            }
            set {
                this.attributeValidatorFieldSpecified = value;
                this.RaisePropertyChanged("AttributeValidatorSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public bool AttributeIsFilterable {
            get {
                return this.attributeIsFilterableField;
            }
            set {
                this.attributeIsFilterableField = value;
                this.RaisePropertyChanged("AttributeIsFilterable");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeIsFilterableSpecified {
            get {
                return this.attributeIsFilterableFieldSpecified;
            }
            set {
                this.attributeIsFilterableFieldSpecified = value;
                this.RaisePropertyChanged("AttributeIsFilterableSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public scSoapApiAttributeFilterWidget AttributeFilterWidget {
            get {
                return this.attributeFilterWidgetField;
            }
            set {
                this.attributeFilterWidgetField = value;
                this.RaisePropertyChanged("AttributeFilterWidget");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeFilterWidgetSpecified {
            get {
                return this.attributeFilterWidgetFieldSpecified;
            }
            set {
                this.attributeFilterWidgetFieldSpecified = value;
                this.RaisePropertyChanged("AttributeFilterWidgetSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=8)]
        public bool AttributeFilterWidgetShowCounts {
            get {
                return this.attributeFilterWidgetShowCountsField;
            }
            set {
                this.attributeFilterWidgetShowCountsField = value;
                this.RaisePropertyChanged("AttributeFilterWidgetShowCounts");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeFilterWidgetShowCountsSpecified {
            get {
                return this.attributeFilterWidgetShowCountsFieldSpecified;
            }
            set {
                this.attributeFilterWidgetShowCountsFieldSpecified = value;
                this.RaisePropertyChanged("AttributeFilterWidgetShowCountsSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=9)]
        public bool AttributeFilterWidgetHideIrrelevant {
            get {
                return this.attributeFilterWidgetHideIrrelevantField;
            }
            set {
                this.attributeFilterWidgetHideIrrelevantField = value;
                this.RaisePropertyChanged("AttributeFilterWidgetHideIrrelevant");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeFilterWidgetHideIrrelevantSpecified {
            get {
                return this.attributeFilterWidgetHideIrrelevantFieldSpecified;
            }
            set {
                this.attributeFilterWidgetHideIrrelevantFieldSpecified = value;
                this.RaisePropertyChanged("AttributeFilterWidgetHideIrrelevantSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=10)]
        public bool AttributeIsSearchable {
            get {
                return this.attributeIsSearchableField;
            }
            set {
                this.attributeIsSearchableField = value;
                this.RaisePropertyChanged("AttributeIsSearchable");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeIsSearchableSpecified {
            get {
                return this.attributeIsSearchableFieldSpecified;
            }
            set {
                this.attributeIsSearchableFieldSpecified = value;
                this.RaisePropertyChanged("AttributeIsSearchableSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=11)]
        public bool AttributeIsComparable {
            get {
                return this.attributeIsComparableField;
            }
            set {
                this.attributeIsComparableField = value;
                this.RaisePropertyChanged("AttributeIsComparable");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeIsComparableSpecified {
            get {
                return this.attributeIsComparableFieldSpecified;
            }
            set {
                this.attributeIsComparableFieldSpecified = value;
                this.RaisePropertyChanged("AttributeIsComparableSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=12)]
        public bool AttributeApplyToAllProducts {
            get {
                return this.attributeApplyToAllProductsField;
            }
            set {
                this.attributeApplyToAllProductsField = value;
                this.RaisePropertyChanged("AttributeApplyToAllProducts");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeApplyToAllProductsSpecified {
            get {
                return this.attributeApplyToAllProductsFieldSpecified;
            }
            set {
                this.attributeApplyToAllProductsFieldSpecified = value;
                this.RaisePropertyChanged("AttributeApplyToAllProductsSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=13)]
        public bool AttributeShowAfterDescription {
            get {
                return this.attributeShowAfterDescriptionField;
            }
            set {
                this.attributeShowAfterDescriptionField = value;
                this.RaisePropertyChanged("AttributeShowAfterDescription");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeShowAfterDescriptionSpecified {
            get {
                return this.attributeShowAfterDescriptionFieldSpecified;
            }
            set {
                this.attributeShowAfterDescriptionFieldSpecified = value;
                this.RaisePropertyChanged("AttributeShowAfterDescriptionSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=14)]
        public bool AttributeShowInTab {
            get {
                return this.attributeShowInTabField;
            }
            set {
                this.attributeShowInTabField = value;
                this.RaisePropertyChanged("AttributeShowInTab");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeShowInTabSpecified {
            get {
                return this.attributeShowInTabFieldSpecified;
            }
            set {
                this.attributeShowInTabFieldSpecified = value;
                this.RaisePropertyChanged("AttributeShowInTabSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=15)]
        public int AttributeSort {
            get {
                return this.attributeSortField;
            }
            set {
                this.attributeSortField = value;
                this.RaisePropertyChanged("AttributeSort");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AttributeSortSpecified {
            get {
                return this.attributeSortFieldSpecified;
            }
            set {
                this.attributeSortFieldSpecified = value;
                this.RaisePropertyChanged("AttributeSortSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=16)]
        public string AttributeCustomData {
            get {
                return this.attributeCustomDataField;
            }
            set {
                this.attributeCustomDataField = value;
                this.RaisePropertyChanged("AttributeCustomData");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=17)]
        public scSoapApiAttributeSyncInfo AttributeSyncInfo {
            get {
                return this.attributeSyncInfoField;
            }
            set {
                this.attributeSyncInfoField = value;
                this.RaisePropertyChanged("AttributeSyncInfo");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiAttributeSyncInfo : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string attributeSyncIdField;
        
        private string hashCodeField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string AttributeSyncId {
            get {
                return this.attributeSyncIdField;
            }
            set {
                this.attributeSyncIdField = value;
                this.RaisePropertyChanged("AttributeSyncId");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string HashCode {
            get {
                return this.hashCodeField;
            }
            set {
                this.hashCodeField = value;
                this.RaisePropertyChanged("HashCode");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiProductClassXAttributeOperation : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiOperationType operationField;
        
        private scSoapApiProductClassXAttribute productClassXAttributeField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public scSoapApiOperationType Operation {
            get {
                return this.operationField;
            }
            set {
                this.operationField = value;
                this.RaisePropertyChanged("Operation");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public scSoapApiProductClassXAttribute ProductClassXAttribute {
            get {
                return this.productClassXAttributeField;
            }
            set {
                this.productClassXAttributeField = value;
                this.RaisePropertyChanged("ProductClassXAttribute");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiProductClassXAttribute : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int productClassXAttributeIdField;
        
        private bool productClassXAttributeIdFieldSpecified;
        
        private scSoapApiProductClassKey productClassKeyField;
        
        private scSoapApiAttributeKey attributeKeyField;
        
        private int productClassXAttributeSortField;
        
        private bool productClassXAttributeSortFieldSpecified;
        
        private string productClassXAttributeCustomDataField;
        
        private scSoapApiProductClassXAttributeSyncInfo productClassXAttributeSyncInfoField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int ProductClassXAttributeId {
            get {
                return this.productClassXAttributeIdField;
            }
            set {
                this.productClassXAttributeIdField = value;
                this.RaisePropertyChanged("ProductClassXAttributeId");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ProductClassXAttributeIdSpecified {
            get {
                return this.productClassXAttributeIdFieldSpecified;
            }
            set {
                this.productClassXAttributeIdFieldSpecified = value;
                this.RaisePropertyChanged("ProductClassXAttributeIdSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public scSoapApiProductClassKey ProductClassKey {
            get {
                return this.productClassKeyField;
            }
            set {
                this.productClassKeyField = value;
                this.RaisePropertyChanged("ProductClassKey");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public scSoapApiAttributeKey AttributeKey {
            get {
                return this.attributeKeyField;
            }
            set {
                this.attributeKeyField = value;
                this.RaisePropertyChanged("AttributeKey");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public int ProductClassXAttributeSort {
            get {
                return this.productClassXAttributeSortField;
            }
            set {
                this.productClassXAttributeSortField = value;
                this.RaisePropertyChanged("ProductClassXAttributeSort");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ProductClassXAttributeSortSpecified {
            get {
                return this.productClassXAttributeSortFieldSpecified;
            }
            set {
                this.productClassXAttributeSortFieldSpecified = value;
                this.RaisePropertyChanged("ProductClassXAttributeSortSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string ProductClassXAttributeCustomData {
            get {
                return this.productClassXAttributeCustomDataField;
            }
            set {
                this.productClassXAttributeCustomDataField = value;
                this.RaisePropertyChanged("ProductClassXAttributeCustomData");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public scSoapApiProductClassXAttributeSyncInfo ProductClassXAttributeSyncInfo {
            get {
                return this.productClassXAttributeSyncInfoField;
            }
            set {
                this.productClassXAttributeSyncInfoField = value;
                this.RaisePropertyChanged("ProductClassXAttributeSyncInfo");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiProductClassXAttributeSyncInfo : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string productClassXAttributeSyncIdField;
        
        private string hashCodeField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string ProductClassXAttributeSyncId {
            get {
                return this.productClassXAttributeSyncIdField;
            }
            set {
                this.productClassXAttributeSyncIdField = value;
                this.RaisePropertyChanged("ProductClassXAttributeSyncId");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string HashCode {
            get {
                return this.hashCodeField;
            }
            set {
                this.hashCodeField = value;
                this.RaisePropertyChanged("HashCode");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiProductClassOperation : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiOperationType operationField;
        
        private scSoapApiProductClass productClassField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public scSoapApiOperationType Operation {
            get {
                return this.operationField;
            }
            set {
                this.operationField = value;
                this.RaisePropertyChanged("Operation");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public scSoapApiProductClass ProductClass {
            get {
                return this.productClassField;
            }
            set {
                this.productClassField = value;
                this.RaisePropertyChanged("ProductClass");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiProductClass : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int productClassIdField;
        
        private bool productClassIdFieldSpecified;
        
        private scSoapApiMultilanguageText[] productClassNameField;
        
        private string productClassCustomDataField;
        
        private scSoapApiProductClassSyncInfo productClassSyncInfoField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int ProductClassId {
            get {
                return this.productClassIdField;
            }
            set {
                this.productClassIdField = value;
                this.RaisePropertyChanged("ProductClassId");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ProductClassIdSpecified {
            get {
                return this.productClassIdFieldSpecified;
            }
            set {
                this.productClassIdFieldSpecified = value;
                this.RaisePropertyChanged("ProductClassIdSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductClassName", Order=1)]
        public scSoapApiMultilanguageText[] ProductClassName {
            get {
                return this.productClassNameField;
            }
            set {
                this.productClassNameField = value;
                this.RaisePropertyChanged("ProductClassName");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string ProductClassCustomData {
            get {
                return this.productClassCustomDataField;
            }
            set {
                this.productClassCustomDataField = value;
                this.RaisePropertyChanged("ProductClassCustomData");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public scSoapApiProductClassSyncInfo ProductClassSyncInfo {
            get {
                return this.productClassSyncInfoField;
            }
            set {
                this.productClassSyncInfoField = value;
                this.RaisePropertyChanged("ProductClassSyncInfo");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiProductClassSyncInfo : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string productClassSyncIdField;
        
        private string hashCodeField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string ProductClassSyncId {
            get {
                return this.productClassSyncIdField;
            }
            set {
                this.productClassSyncIdField = value;
                this.RaisePropertyChanged("ProductClassSyncId");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string HashCode {
            get {
                return this.hashCodeField;
            }
            set {
                this.hashCodeField = value;
                this.RaisePropertyChanged("HashCode");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiManufacturerOperation : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiOperationType operationField;
        
        private scSoapApiManufacturer manufacturerField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public scSoapApiOperationType Operation {
            get {
                return this.operationField;
            }
            set {
                this.operationField = value;
                this.RaisePropertyChanged("Operation");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public scSoapApiManufacturer Manufacturer {
            get {
                return this.manufacturerField;
            }
            set {
                this.manufacturerField = value;
                this.RaisePropertyChanged("Manufacturer");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
