#pragma warning disable 1591

namespace ObviZa.SynchronizationService.ObviZaService {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class scSoapApiOrderItem : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int orderItemIdField;
        
        private decimal orderItemPriceField;
        
        private decimal orderItemCustomerCurrencyPriceField;
        
        private int orderItemQtyField;
        
        private decimal orderItemTotalField;
        
        private bool orderItemTotalFieldSpecified;
        
        private decimal orderItemCustomerCurrencyTotalField;
        
        private bool orderItemCustomerCurrencyTotalFieldSpecified;
        
        private decimal orderItemDiscountField;
        
        private bool orderItemDiscountFieldSpecified;
        
        private decimal orderItemCustomerCurrencyDiscountField;
        
        private bool orderItemCustomerCurrencyDiscountFieldSpecified;
        
        private string orderItemProductCodeField;
        
        private string orderItemProductNameField;
        
        private string orderItemCustomerLanguageProductNameField;
        
        private string orderItemCategoryNameField;
        
        private string orderItemCustomerLanguageCategoryNameField;
        
        private scSoapApiOrderItem[] orderItemBundledItemsField;
        
        private scSoapApiOrderItemOption[] orderItemOptionsField;
        
        private scSoapApiOrderItemLocalOption[] orderItemLocalOptionsField;
        
        private string orderItemCustomDataField;

        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int OrderItemId {
            get {
                return this.orderItemIdField;
            }
            set {
                this.orderItemIdField = value;
                this.RaisePropertyChanged("OrderItemId");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public decimal OrderItemPrice {
            get {
                return this.orderItemPriceField;
            }
            set {
                this.orderItemPriceField = value;
                this.RaisePropertyChanged("OrderItemPrice");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public decimal OrderItemCustomerCurrencyPrice {
            get {
                return this.orderItemCustomerCurrencyPriceField;
            }
            set {
                this.orderItemCustomerCurrencyPriceField = value;
                this.RaisePropertyChanged("OrderItemCustomerCurrencyPrice");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public int OrderItemQty {
            get {
                return this.orderItemQtyField;
            }
            set {
                this.orderItemQtyField = value;
                this.RaisePropertyChanged("OrderItemQty");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public decimal OrderItemTotal {
            get {
                return this.orderItemTotalField;
            }
            set {
                this.orderItemTotalField = value;
                this.RaisePropertyChanged("OrderItemTotal");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderItemTotalSpecified {
            get {
                return this.orderItemTotalFieldSpecified;
            }
            set {
                this.orderItemTotalFieldSpecified = value;
                this.RaisePropertyChanged("OrderItemTotalSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public decimal OrderItemCustomerCurrencyTotal {
            get {
                return this.orderItemCustomerCurrencyTotalField;
            }
            set {
                this.orderItemCustomerCurrencyTotalField = value;
                this.RaisePropertyChanged("OrderItemCustomerCurrencyTotal");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderItemCustomerCurrencyTotalSpecified {
            get {
                return this.orderItemCustomerCurrencyTotalFieldSpecified;
            }
            set {
                this.orderItemCustomerCurrencyTotalFieldSpecified = value;
                this.RaisePropertyChanged("OrderItemCustomerCurrencyTotalSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public decimal OrderItemDiscount {
            get {
                return this.orderItemDiscountField;
            }
            set {
                this.orderItemDiscountField = value;
                this.RaisePropertyChanged("OrderItemDiscount");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderItemDiscountSpecified {
            get {
                return this.orderItemDiscountFieldSpecified;
            }
            set {
                this.orderItemDiscountFieldSpecified = value;
                this.RaisePropertyChanged("OrderItemDiscountSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public decimal OrderItemCustomerCurrencyDiscount {
            get {
                return this.orderItemCustomerCurrencyDiscountField;
            }
            set {
                this.orderItemCustomerCurrencyDiscountField = value;
                this.RaisePropertyChanged("OrderItemCustomerCurrencyDiscount");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderItemCustomerCurrencyDiscountSpecified {
            get {
                return this.orderItemCustomerCurrencyDiscountFieldSpecified;
            }
            set {
                this.orderItemCustomerCurrencyDiscountFieldSpecified = value;
                this.RaisePropertyChanged("OrderItemCustomerCurrencyDiscountSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=8)]
        public string OrderItemProductCode {
            get {
                return this.orderItemProductCodeField;
            }
            set {
                this.orderItemProductCodeField = value;
                this.RaisePropertyChanged("OrderItemProductCode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=9)]
        public string OrderItemProductName {
            get {
                return this.orderItemProductNameField;
            }
            set {
                this.orderItemProductNameField = value;
                this.RaisePropertyChanged("OrderItemProductName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=10)]
        public string OrderItemCustomerLanguageProductName {
            get {
                return this.orderItemCustomerLanguageProductNameField;
            }
            set {
                this.orderItemCustomerLanguageProductNameField = value;
                this.RaisePropertyChanged("OrderItemCustomerLanguageProductName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=11)]
        public string OrderItemCategoryName {
            get {
                return this.orderItemCategoryNameField;
            }
            set {
                this.orderItemCategoryNameField = value;
                this.RaisePropertyChanged("OrderItemCategoryName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=12)]
        public string OrderItemCustomerLanguageCategoryName {
            get {
                return this.orderItemCustomerLanguageCategoryNameField;
            }
            set {
                this.orderItemCustomerLanguageCategoryNameField = value;
                this.RaisePropertyChanged("OrderItemCustomerLanguageCategoryName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("OrderItemBundledItems", Order=13)]
        public scSoapApiOrderItem[] OrderItemBundledItems {
            get {
                return this.orderItemBundledItemsField;
            }
            set {
                this.orderItemBundledItemsField = value;
                this.RaisePropertyChanged("OrderItemBundledItems");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("OrderItemOptions", Order=14)]
        public scSoapApiOrderItemOption[] OrderItemOptions {
            get {
                return this.orderItemOptionsField;
            }
            set {
                this.orderItemOptionsField = value;
                this.RaisePropertyChanged("OrderItemOptions");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("OrderItemLocalOptions", Order=15)]
        public scSoapApiOrderItemLocalOption[] OrderItemLocalOptions {
            get {
                return this.orderItemLocalOptionsField;
            }
            set {
                this.orderItemLocalOptionsField = value;
                this.RaisePropertyChanged("OrderItemLocalOptions");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=16)]
        public string OrderItemCustomData {
            get {
                return this.orderItemCustomDataField;
            }
            set {
                this.orderItemCustomDataField = value;
                this.RaisePropertyChanged("OrderItemCustomData");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class scSoapApiOrderItemOption : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int orderItemOptionIdField;
        
        private scSoapApiOrderItemOptionGroupType orderItemOptionGroupTypeField;
        
        private scSoapApiOrderItemOptionPriceModType orderItemOptionPriceModTypeField;
        
        private decimal orderItemOptionPriceModValueField;
        
        private decimal orderItemOptionPriceField;
        
        private decimal orderItemOptionCustomerCurrencyPriceField;
        
        private string orderItemOptionGroupNameField;
        
        private string orderItemCustomerLanguageOptionGroupNameField;
        
        private string orderItemOptionNameField;
        
        private string orderItemCustomerLanguageOptionNameField;
        
        private string orderItemOptionUserTextField;
        
        private string orderItemOptionCustomDataField;

        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int OrderItemOptionId {
            get {
                return this.orderItemOptionIdField;
            }
            set {
                this.orderItemOptionIdField = value;
                this.RaisePropertyChanged("OrderItemOptionId");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public scSoapApiOrderItemOptionGroupType OrderItemOptionGroupType {
            get {
                return this.orderItemOptionGroupTypeField;
            }
            set {
                this.orderItemOptionGroupTypeField = value;
                this.RaisePropertyChanged("OrderItemOptionGroupType");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public scSoapApiOrderItemOptionPriceModType OrderItemOptionPriceModType {
            get {
                return this.orderItemOptionPriceModTypeField;
            }
            set {
                this.orderItemOptionPriceModTypeField = value;
                this.RaisePropertyChanged("OrderItemOptionPriceModType");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public decimal OrderItemOptionPriceModValue {
            get {
                return this.orderItemOptionPriceModValueField;
            }
            set {
                this.orderItemOptionPriceModValueField = value;
                this.RaisePropertyChanged("OrderItemOptionPriceModValue");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public decimal OrderItemOptionPrice {
            get {
                return this.orderItemOptionPriceField;
            }
            set {
                this.orderItemOptionPriceField = value;
                this.RaisePropertyChanged("OrderItemOptionPrice");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public decimal OrderItemOptionCustomerCurrencyPrice {
            get {
                return this.orderItemOptionCustomerCurrencyPriceField;
            }
            set {
                this.orderItemOptionCustomerCurrencyPriceField = value;
                this.RaisePropertyChanged("OrderItemOptionCustomerCurrencyPrice");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public string OrderItemOptionGroupName {
            get {
                return this.orderItemOptionGroupNameField;
            }
            set {
                this.orderItemOptionGroupNameField = value;
                this.RaisePropertyChanged("OrderItemOptionGroupName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public string OrderItemCustomerLanguageOptionGroupName {
            get {
                return this.orderItemCustomerLanguageOptionGroupNameField;
            }
            set {
                this.orderItemCustomerLanguageOptionGroupNameField = value;
                this.RaisePropertyChanged("OrderItemCustomerLanguageOptionGroupName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=8)]
        public string OrderItemOptionName {
            get {
                return this.orderItemOptionNameField;
            }
            set {
                this.orderItemOptionNameField = value;
                this.RaisePropertyChanged("OrderItemOptionName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=9)]
        public string OrderItemCustomerLanguageOptionName {
            get {
                return this.orderItemCustomerLanguageOptionNameField;
            }
            set {
                this.orderItemCustomerLanguageOptionNameField = value;
                this.RaisePropertyChanged("OrderItemCustomerLanguageOptionName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=10)]
        public string OrderItemOptionUserText {
            get {
                return this.orderItemOptionUserTextField;
            }
            set {
                this.orderItemOptionUserTextField = value;
                this.RaisePropertyChanged("OrderItemOptionUserText");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=11)]
        public string OrderItemOptionCustomData {
            get {
                return this.orderItemOptionCustomDataField;
            }
            set {
                this.orderItemOptionCustomDataField = value;
                this.RaisePropertyChanged("OrderItemOptionCustomData");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class scSoapApiOrderItemLocalOption : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int orderItemOptionIdField;
        
        private scSoapApiOrderItemOptionGroupType orderItemOptionGroupTypeField;
        
        private scSoapApiOrderItemOptionPriceModType orderItemOptionPriceModTypeField;
        
        private decimal orderItemOptionPriceModValueField;
        
        private decimal orderItemOptionPriceField;
        
        private decimal orderItemOptionCustomerCurrencyPriceField;
        
        private string orderItemOptionGroupNameField;
        
        private string orderItemCustomerLanguageOptionGroupNameField;
        
        private string orderItemOptionNameField;
        
        private string orderItemCustomerLanguageOptionNameField;
        
        private string orderItemOptionUserTextField;
        
        private string orderItemOptionCustomDataField;

        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int OrderItemOptionId {
            get {
                return this.orderItemOptionIdField;
            }
            set {
                this.orderItemOptionIdField = value;
                this.RaisePropertyChanged("OrderItemOptionId");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public scSoapApiOrderItemOptionGroupType OrderItemOptionGroupType {
            get {
                return this.orderItemOptionGroupTypeField;
            }
            set {
                this.orderItemOptionGroupTypeField = value;
                this.RaisePropertyChanged("OrderItemOptionGroupType");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public scSoapApiOrderItemOptionPriceModType OrderItemOptionPriceModType {
            get {
                return this.orderItemOptionPriceModTypeField;
            }
            set {
                this.orderItemOptionPriceModTypeField = value;
                this.RaisePropertyChanged("OrderItemOptionPriceModType");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public decimal OrderItemOptionPriceModValue {
            get {
                return this.orderItemOptionPriceModValueField;
            }
            set {
                this.orderItemOptionPriceModValueField = value;
                this.RaisePropertyChanged("OrderItemOptionPriceModValue");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public decimal OrderItemOptionPrice {
            get {
                return this.orderItemOptionPriceField;
            }
            set {
                this.orderItemOptionPriceField = value;
                this.RaisePropertyChanged("OrderItemOptionPrice");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public decimal OrderItemOptionCustomerCurrencyPrice {
            get {
                return this.orderItemOptionCustomerCurrencyPriceField;
            }
            set {
                this.orderItemOptionCustomerCurrencyPriceField = value;
                this.RaisePropertyChanged("OrderItemOptionCustomerCurrencyPrice");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public string OrderItemOptionGroupName {
            get {
                return this.orderItemOptionGroupNameField;
            }
            set {
                this.orderItemOptionGroupNameField = value;
                this.RaisePropertyChanged("OrderItemOptionGroupName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public string OrderItemCustomerLanguageOptionGroupName {
            get {
                return this.orderItemCustomerLanguageOptionGroupNameField;
            }
            set {
                this.orderItemCustomerLanguageOptionGroupNameField = value;
                this.RaisePropertyChanged("OrderItemCustomerLanguageOptionGroupName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=8)]
        public string OrderItemOptionName {
            get {
                return this.orderItemOptionNameField;
            }
            set {
                this.orderItemOptionNameField = value;
                this.RaisePropertyChanged("OrderItemOptionName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=9)]
        public string OrderItemCustomerLanguageOptionName {
            get {
                return this.orderItemCustomerLanguageOptionNameField;
            }
            set {
                this.orderItemCustomerLanguageOptionNameField = value;
                this.RaisePropertyChanged("OrderItemCustomerLanguageOptionName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=10)]
        public string OrderItemOptionUserText {
            get {
                return this.orderItemOptionUserTextField;
            }
            set {
                this.orderItemOptionUserTextField = value;
                this.RaisePropertyChanged("OrderItemOptionUserText");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=11)]
        public string OrderItemOptionCustomData {
            get {
                return this.orderItemOptionCustomDataField;
            }
            set {
                this.orderItemOptionCustomDataField = value;
                this.RaisePropertyChanged("OrderItemOptionCustomData");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class scSoapApiOrderTotalLine : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int orderTotalLineIdField;
        
        private bool orderTotalLineIdFieldSpecified;
        
        private scSoapApiOrderTotalLineType orderTotalLineTypeField;
        
        private bool orderTotalLineTypeFieldSpecified;
        
        private string orderTotalLineNameField;
        
        private string orderTotalLineCustomerLanguageNameField;
        
        private decimal orderTotalLineAmountField;
        
        private bool orderTotalLineAmountFieldSpecified;
        
        private decimal orderTotalLineCustomerCurrencyAmountField;
        
        private bool orderTotalLineCustomerCurrencyAmountFieldSpecified;
        
        private int orderTotalLineSortField;
        
        private bool orderTotalLineSortFieldSpecified;
        
        private string orderTotalCustomDataField;

        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int OrderTotalLineId {
            get {
                return this.orderTotalLineIdField;
            }
            set {
                this.orderTotalLineIdField = value;
                this.RaisePropertyChanged("OrderTotalLineId");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderTotalLineIdSpecified {
            get {
                return this.orderTotalLineIdFieldSpecified;
            }
            set {
                this.orderTotalLineIdFieldSpecified = value;
                this.RaisePropertyChanged("OrderTotalLineIdSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public scSoapApiOrderTotalLineType OrderTotalLineType {
            get {
                return this.orderTotalLineTypeField;
            }
            set {
                this.orderTotalLineTypeField = value;
                this.RaisePropertyChanged("OrderTotalLineType");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderTotalLineTypeSpecified {
            get {
                return this.orderTotalLineTypeFieldSpecified;
            }
            set {
                this.orderTotalLineTypeFieldSpecified = value;
                this.RaisePropertyChanged("OrderTotalLineTypeSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string OrderTotalLineName {
            get {
                return this.orderTotalLineNameField;
            }
            set {
                this.orderTotalLineNameField = value;
                this.RaisePropertyChanged("OrderTotalLineName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public string OrderTotalLineCustomerLanguageName {
            get {
                return this.orderTotalLineCustomerLanguageNameField;
            }
            set {
                this.orderTotalLineCustomerLanguageNameField = value;
                this.RaisePropertyChanged("OrderTotalLineCustomerLanguageName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public decimal OrderTotalLineAmount {
            get {
                return this.orderTotalLineAmountField;
            }
            set {
                this.orderTotalLineAmountField = value;
                this.RaisePropertyChanged("OrderTotalLineAmount");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderTotalLineAmountSpecified {
            get {
                return this.orderTotalLineAmountFieldSpecified;
            }
            set {
                this.orderTotalLineAmountFieldSpecified = value;
                this.RaisePropertyChanged("OrderTotalLineAmountSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public decimal OrderTotalLineCustomerCurrencyAmount {
            get {
                return this.orderTotalLineCustomerCurrencyAmountField;
            }
            set {
                this.orderTotalLineCustomerCurrencyAmountField = value;
                this.RaisePropertyChanged("OrderTotalLineCustomerCurrencyAmount");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderTotalLineCustomerCurrencyAmountSpecified {
            get {
                return this.orderTotalLineCustomerCurrencyAmountFieldSpecified;
            }
            set {
                this.orderTotalLineCustomerCurrencyAmountFieldSpecified = value;
                this.RaisePropertyChanged("OrderTotalLineCustomerCurrencyAmountSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public int OrderTotalLineSort {
            get {
                return this.orderTotalLineSortField;
            }
            set {
                this.orderTotalLineSortField = value;
                this.RaisePropertyChanged("OrderTotalLineSort");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderTotalLineSortSpecified {
            get {
                return this.orderTotalLineSortFieldSpecified;
            }
            set {
                this.orderTotalLineSortFieldSpecified = value;
                this.RaisePropertyChanged("OrderTotalLineSortSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public string OrderTotalCustomData {
            get {
                return this.orderTotalCustomDataField;
            }
            set {
                this.orderTotalCustomDataField = value;
                this.RaisePropertyChanged("OrderTotalCustomData");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class scSoapApiRelatedProductOperation : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiOperationType operationField;
        
        private scSoapApiRelatedProduct relatedProductField;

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
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public scSoapApiRelatedProduct RelatedProduct {
            get {
                return this.relatedProductField;
            }
            set {
                this.relatedProductField = value;
                this.RaisePropertyChanged("RelatedProduct");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class scSoapApiRelatedProduct : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int relatedProductRecordIdField;
        
        private bool relatedProductRecordIdFieldSpecified;
        
        private scSoapApiProductKey productKeyField;
        
        private scSoapApiProductKey relatedProductKeyField;
        
        private int relatedProductSortField;
        
        private bool relatedProductSortFieldSpecified;
        
        private string relatedProductCustomDataField;
        
        private scSoapApiRelatedProductSyncInfo relatedProductSyncInfoField;

        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int RelatedProductRecordId {
            get {
                return this.relatedProductRecordIdField;
            }
            set {
                this.relatedProductRecordIdField = value;
                this.RaisePropertyChanged("RelatedProductRecordId");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool RelatedProductRecordIdSpecified {
            get {
                return this.relatedProductRecordIdFieldSpecified;
            }
            set {
                this.relatedProductRecordIdFieldSpecified = value;
                this.RaisePropertyChanged("RelatedProductRecordIdSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public scSoapApiProductKey ProductKey {
            get {
                return this.productKeyField;
            }
            set {
                this.productKeyField = value;
                this.RaisePropertyChanged("ProductKey");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public scSoapApiProductKey RelatedProductKey {
            get {
                return this.relatedProductKeyField;
            }
            set {
                this.relatedProductKeyField = value;
                this.RaisePropertyChanged("RelatedProductKey");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public int RelatedProductSort {
            get {
                return this.relatedProductSortField;
            }
            set {
                this.relatedProductSortField = value;
                this.RaisePropertyChanged("RelatedProductSort");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool RelatedProductSortSpecified {
            get {
                return this.relatedProductSortFieldSpecified;
            }
            set {
                this.relatedProductSortFieldSpecified = value;
                this.RaisePropertyChanged("RelatedProductSortSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string RelatedProductCustomData {
            get {
                return this.relatedProductCustomDataField;
            }
            set {
                this.relatedProductCustomDataField = value;
                this.RaisePropertyChanged("RelatedProductCustomData");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public scSoapApiRelatedProductSyncInfo RelatedProductSyncInfo {
            get {
                return this.relatedProductSyncInfoField;
            }
            set {
                this.relatedProductSyncInfoField = value;
                this.RaisePropertyChanged("RelatedProductSyncInfo");
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}

#pragma warning restore 1591
