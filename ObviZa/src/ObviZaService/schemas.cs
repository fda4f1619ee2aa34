namespace ObviZa.SynchronizationService.ObviZaService {
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System;
    using System.ComponentModel;
    using System.Xml;
    using System.ServiceModel;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiAddSyncInfoRequest : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int syncTransactionIdField;
        
        private scSoapApiCustomerSyncInfo[] customerSyncInfoField;
        
        private scSoapApiCustomerAddressSyncInfo[] customerAddressSyncInfoField;
        
        private scSoapApiCustomerGroupSyncInfo[] customerGroupSyncInfoField;
        
        private scSoapApiCategorySyncInfo[] categorySyncInfoField;
        
        private scSoapApiManufacturerSyncInfo[] manufacturerSyncInfoField;
        
        private scSoapApiProductClassSyncInfo[] productClassSyncInfoField;
        
        private scSoapApiProductClassXAttributeSyncInfo[] productClassXAttributeSyncInfoField;
        
        private scSoapApiAttributeSyncInfo[] attributeSyncInfoField;
        
        private scSoapApiAttributeOptionSyncInfo[] attributeOptionSyncInfoField;
        
        private scSoapApiAttributeIntervalSyncInfo[] attributeIntervalSyncInfoField;
        
        private scSoapApiProductAttributeValueSyncInfo[] productAttributeValueSyncInfoField;
        
        private scSoapApiProductImageSyncInfo[] productImageSyncInfoField;
        
        private scSoapApiProductFileSyncInfo[] productFileSyncInfoField;
        
        private scSoapApiProductSyncInfo[] productSyncInfoField;
        
        private scSoapApiBundleProductSyncInfo[] bundleProductSyncInfoField;
        
        private scSoapApiLocalOptionSyncInfo[] localOptionSyncInfoField;
        
        private scSoapApiLocalOptionGroupSyncInfo[] localOptionGroupSyncInfoField;
        
        private scSoapApiOptionGroupSyncInfo[] optionGroupSyncInfoField;
        
        private scSoapApiOptionSyncInfo[] optionSyncInfoField;
        
        private scSoapApiProductVariantSyncInfo[] productVariantSyncInfoField;
        
        private scSoapApiRelatedProductSyncInfo[] relatedProductSyncInfoField;
        
        private System.ComponentModel.PropertyChangedEventHandler propertyChanged;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int SyncTransactionId {
            get {
                return this.syncTransactionIdField;
            }
            set {
                this.syncTransactionIdField = value;
                this.RaisePropertyChanged("SyncTransactionId");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("CustomerSyncInfo", Order=1)]
        public scSoapApiCustomerSyncInfo[] CustomerSyncInfo {
            get {
                return this.customerSyncInfoField;
            }
            set {
                this.customerSyncInfoField = value;
                this.RaisePropertyChanged("CustomerSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("CustomerAddressSyncInfo", Order=2)]
        public scSoapApiCustomerAddressSyncInfo[] CustomerAddressSyncInfo {
            get {
                return this.customerAddressSyncInfoField;
            }
            set {
                this.customerAddressSyncInfoField = value;
                this.RaisePropertyChanged("CustomerAddressSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("CustomerGroupSyncInfo", Order=3)]
        public scSoapApiCustomerGroupSyncInfo[] CustomerGroupSyncInfo {
            get {
                return this.customerGroupSyncInfoField;
            }
            set {
                this.customerGroupSyncInfoField = value;
                this.RaisePropertyChanged("CustomerGroupSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("CategorySyncInfo", Order=4)]
        public scSoapApiCategorySyncInfo[] CategorySyncInfo {
            get {
                return this.categorySyncInfoField;
            }
            set {
                this.categorySyncInfoField = value;
                this.RaisePropertyChanged("CategorySyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ManufacturerSyncInfo", Order=5)]
        public scSoapApiManufacturerSyncInfo[] ManufacturerSyncInfo {
            get {
                return this.manufacturerSyncInfoField;
            }
            set {
                this.manufacturerSyncInfoField = value;
                this.RaisePropertyChanged("ManufacturerSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ProductClassSyncInfo", Order=6)]
        public scSoapApiProductClassSyncInfo[] ProductClassSyncInfo {
            get {
                return this.productClassSyncInfoField;
            }
            set {
                this.productClassSyncInfoField = value;
                this.RaisePropertyChanged("ProductClassSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ProductClassXAttributeSyncInfo", Order=7)]
        public scSoapApiProductClassXAttributeSyncInfo[] ProductClassXAttributeSyncInfo {
            get {
                return this.productClassXAttributeSyncInfoField;
            }
            set {
                this.productClassXAttributeSyncInfoField = value;
                this.RaisePropertyChanged("ProductClassXAttributeSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("AttributeSyncInfo", Order=8)]
        public scSoapApiAttributeSyncInfo[] AttributeSyncInfo {
            get {
                return this.attributeSyncInfoField;
            }
            set {
                this.attributeSyncInfoField = value;
                this.RaisePropertyChanged("AttributeSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("AttributeOptionSyncInfo", Order=9)]
        public scSoapApiAttributeOptionSyncInfo[] AttributeOptionSyncInfo {
            get {
                return this.attributeOptionSyncInfoField;
            }
            set {
                this.attributeOptionSyncInfoField = value;
                this.RaisePropertyChanged("AttributeOptionSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("AttributeIntervalSyncInfo", Order=10)]
        public scSoapApiAttributeIntervalSyncInfo[] AttributeIntervalSyncInfo {
            get {
                return this.attributeIntervalSyncInfoField;
            }
            set {
                this.attributeIntervalSyncInfoField = value;
                this.RaisePropertyChanged("AttributeIntervalSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ProductAttributeValueSyncInfo", Order=11)]
        public scSoapApiProductAttributeValueSyncInfo[] ProductAttributeValueSyncInfo {
            get {
                return this.productAttributeValueSyncInfoField;
            }
            set {
                this.productAttributeValueSyncInfoField = value;
                this.RaisePropertyChanged("ProductAttributeValueSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ProductImageSyncInfo", Order=12)]
        public scSoapApiProductImageSyncInfo[] ProductImageSyncInfo {
            get {
                return this.productImageSyncInfoField;
            }
            set {
                this.productImageSyncInfoField = value;
                this.RaisePropertyChanged("ProductImageSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ProductFileSyncInfo", Order=13)]
        public scSoapApiProductFileSyncInfo[] ProductFileSyncInfo {
            get {
                return this.productFileSyncInfoField;
            }
            set {
                this.productFileSyncInfoField = value;
                this.RaisePropertyChanged("ProductFileSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ProductSyncInfo", Order=14)]
        public scSoapApiProductSyncInfo[] ProductSyncInfo {
            get {
                return this.productSyncInfoField;
            }
            set {
                this.productSyncInfoField = value;
                this.RaisePropertyChanged("ProductSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("BundleProductSyncInfo", Order=15)]
        public scSoapApiBundleProductSyncInfo[] BundleProductSyncInfo {
            get {
                return this.bundleProductSyncInfoField;
            }
            set {
                this.bundleProductSyncInfoField = value;
                this.RaisePropertyChanged("BundleProductSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("LocalOptionSyncInfo", Order=16)]
        public scSoapApiLocalOptionSyncInfo[] LocalOptionSyncInfo {
            get {
                return this.localOptionSyncInfoField;
            }
            set {
                this.localOptionSyncInfoField = value;
                this.RaisePropertyChanged("LocalOptionSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("LocalOptionGroupSyncInfo", Order=17)]
        public scSoapApiLocalOptionGroupSyncInfo[] LocalOptionGroupSyncInfo {
            get {
                return this.localOptionGroupSyncInfoField;
            }
            set {
                this.localOptionGroupSyncInfoField = value;
                this.RaisePropertyChanged("LocalOptionGroupSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("OptionGroupSyncInfo", Order=18)]
        public scSoapApiOptionGroupSyncInfo[] OptionGroupSyncInfo {
            get {
                return this.optionGroupSyncInfoField;
            }
            set {
                this.optionGroupSyncInfoField = value;
                this.RaisePropertyChanged("OptionGroupSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("OptionSyncInfo", Order=19)]
        public scSoapApiOptionSyncInfo[] OptionSyncInfo {
            get {
                return this.optionSyncInfoField;
            }
            set {
                this.optionSyncInfoField = value;
                this.RaisePropertyChanged("OptionSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("ProductVariantSyncInfo", Order=20)]
        public scSoapApiProductVariantSyncInfo[] ProductVariantSyncInfo {
            get {
                return this.productVariantSyncInfoField;
            }
            set {
                this.productVariantSyncInfoField = value;
                this.RaisePropertyChanged("ProductVariantSyncInfo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("RelatedProductSyncInfo", Order=21)]
        public scSoapApiRelatedProductSyncInfo[] RelatedProductSyncInfo {
            get {
                return this.relatedProductSyncInfoField;
            }
            set {
                this.relatedProductSyncInfoField = value;
                this.RaisePropertyChanged("RelatedProductSyncInfo");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.propertyChanged = ((System.ComponentModel.PropertyChangedEventHandler)(System.Delegate.Combine(this.propertyChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.propertyChanged = ((System.ComponentModel.PropertyChangedEventHandler)(System.Delegate.Remove(this.propertyChanged, value)));
            }
        }
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.propertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiAddSyncInfoResponse : object, System.ComponentModel.INotifyPropertyChanged {
        private System.ComponentModel.PropertyChangedEventHandler propertyChanged;

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.propertyChanged = ((System.ComponentModel.PropertyChangedEventHandler)(System.Delegate.Combine(this.propertyChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.propertyChanged = ((System.ComponentModel.PropertyChangedEventHandler)(System.Delegate.Remove(this.propertyChanged, value)));
            }
        }
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.propertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [MessageContract(IsWrapped=false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class addSyncInfoRequest {
        
        [MessageHeader(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiRequestHeader scSoapApiRequestHeader;
        
        [MessageBodyMember(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiAddSyncInfoRequest scSoapApiAddSyncInfoRequest;
        
        public addSyncInfoRequest() {
        }
        
        public addSyncInfoRequest(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiAddSyncInfoRequest scSoapApiAddSyncInfoRequest) {
            this.scSoapApiRequestHeader = scSoapApiRequestHeader;
            this.scSoapApiAddSyncInfoRequest = scSoapApiAddSyncInfoRequest;
        }
    }
    
    [MessageContract(IsWrapped=false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class addSyncInfoResponse {
        
        [MessageHeader(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiResponseHeader scSoapApiResponseHeader;
        
        [MessageBodyMember(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiAddSyncInfoResponse scSoapApiAddSyncInfoResponse;
        
        public addSyncInfoResponse() {
        }
        
        public addSyncInfoResponse(scSoapApiResponseHeader scSoapApiResponseHeader, scSoapApiAddSyncInfoResponse scSoapApiAddSyncInfoResponse) {
            this.scSoapApiResponseHeader = scSoapApiResponseHeader;
            this.scSoapApiAddSyncInfoResponse = scSoapApiAddSyncInfoResponse;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiPerformSyncTransactionRequest : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int syncTransactionIdField;
        
        private bool returnNonSyncedField;
        
        private System.ComponentModel.PropertyChangedEventHandler propertyChanged;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int SyncTransactionId {
            get {
                return this.syncTransactionIdField;
            }
            set {
                this.syncTransactionIdField = value;
                this.RaisePropertyChanged("SyncTransactionId");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public bool ReturnNonSynced {
            get {
                return this.returnNonSyncedField;
            }
            set {
                this.returnNonSyncedField = value;
                this.RaisePropertyChanged("ReturnNonSynced");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.propertyChanged = ((System.ComponentModel.PropertyChangedEventHandler)(System.Delegate.Combine(this.propertyChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.propertyChanged = ((System.ComponentModel.PropertyChangedEventHandler)(System.Delegate.Remove(this.propertyChanged, value)));
            }
        }
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.propertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiPerformSyncTransactionResponse : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int operationsCountField;
        
        private System.ComponentModel.PropertyChangedEventHandler propertyChanged;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int OperationsCount {
            get {
                return this.operationsCountField;
            }
            set {
                this.operationsCountField = value;
                this.RaisePropertyChanged("OperationsCount");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.propertyChanged = ((System.ComponentModel.PropertyChangedEventHandler)(System.Delegate.Combine(this.propertyChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.propertyChanged = ((System.ComponentModel.PropertyChangedEventHandler)(System.Delegate.Remove(this.propertyChanged, value)));
            }
        }
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.propertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [MessageContract(IsWrapped=false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class performSyncTransactionRequest {
        
        [MessageHeader(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiRequestHeader scSoapApiRequestHeader;
        
        [MessageBodyMember(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiPerformSyncTransactionRequest scSoapApiPerformSyncTransactionRequest;
        
        public performSyncTransactionRequest() {
        }
        
        public performSyncTransactionRequest(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiPerformSyncTransactionRequest scSoapApiPerformSyncTransactionRequest) {
            this.scSoapApiRequestHeader = scSoapApiRequestHeader;
            this.scSoapApiPerformSyncTransactionRequest = scSoapApiPerformSyncTransactionRequest;
        }
    }
    
    [MessageContract(IsWrapped=false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class performSyncTransactionResponse {
        
        [MessageHeader(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiResponseHeader scSoapApiResponseHeader;
        
        [MessageBodyMember(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiPerformSyncTransactionResponse scSoapApiPerformSyncTransactionResponse;
        
        public performSyncTransactionResponse() {
        }
        
        public performSyncTransactionResponse(scSoapApiResponseHeader scSoapApiResponseHeader, scSoapApiPerformSyncTransactionResponse scSoapApiPerformSyncTransactionResponse) {
            this.scSoapApiResponseHeader = scSoapApiResponseHeader;
            this.scSoapApiPerformSyncTransactionResponse = scSoapApiPerformSyncTransactionResponse;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiGetSyncTransactionResultsRequest : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int syncTransactionIdField;
        
        private int pageNumberField;
        
        private int operationsPerPageField;
        
        private System.ComponentModel.PropertyChangedEventHandler propertyChanged;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int SyncTransactionId {
            get {
                return this.syncTransactionIdField;
            }
            set {
                this.syncTransactionIdField = value;
                this.RaisePropertyChanged("SyncTransactionId");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public int PageNumber {
            get {
                return this.pageNumberField;
            }
            set {
                this.pageNumberField = value;
                this.RaisePropertyChanged("PageNumber");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public int OperationsPerPage {
            get {
                return this.operationsPerPageField;
            }
            set {
                this.operationsPerPageField = value;
                this.RaisePropertyChanged("OperationsPerPage");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                this.propertyChanged = ((System.ComponentModel.PropertyChangedEventHandler)(System.Delegate.Combine(this.propertyChanged, value)));
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                this.propertyChanged = ((System.ComponentModel.PropertyChangedEventHandler)(System.Delegate.Remove(this.propertyChanged, value)));
            }
        }
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.propertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
