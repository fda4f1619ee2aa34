namespace ObviZa.SynchronizationService.ObviZaService {
    using System.Xml.Serialization;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiCustomerGroupOperationResult : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiOperationType operationField;
        
        private scSoapApiOperationStatusCode operationStatusCodeField;
        
        private string operationStatusMessageField;
        
        private int customerGroupIdField;
        
        private bool customerGroupIdFieldSpecified;
        
        private string customerGroupSyncIdField;
        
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
        public scSoapApiOperationStatusCode OperationStatusCode {
            get {
                return this.operationStatusCodeField;
            }
            set {
                this.operationStatusCodeField = value;
                this.RaisePropertyChanged("OperationStatusCode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string OperationStatusMessage {
            get {
                return this.operationStatusMessageField;
            }
            set {
                this.operationStatusMessageField = value;
                this.RaisePropertyChanged("OperationStatusMessage");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public int CustomerGroupId {
            get {
                return this.customerGroupIdField;
            }
            set {
                this.customerGroupIdField = value;
                this.RaisePropertyChanged("CustomerGroupId");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool CustomerGroupIdSpecified {
            get {
                return this.customerGroupIdFieldSpecified;
            }
            set {
                this.customerGroupIdFieldSpecified = value;
                this.RaisePropertyChanged("CustomerGroupIdSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string CustomerGroupSyncId {
            get {
                return this.customerGroupSyncIdField;
            }
            set {
                this.customerGroupSyncIdField = value;
                this.RaisePropertyChanged("CustomerGroupSyncId");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiCustomerAddressOperationResult : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiOperationType operationField;
        
        private scSoapApiOperationStatusCode operationStatusCodeField;
        
        private string operationStatusMessageField;
        
        private int customerAddressIdField;
        
        private bool customerAddressIdFieldSpecified;
        
        private string customerAddressSyncIdField;
        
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
        public scSoapApiOperationStatusCode OperationStatusCode {
            get {
                return this.operationStatusCodeField;
            }
            set {
                this.operationStatusCodeField = value;
                this.RaisePropertyChanged("OperationStatusCode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string OperationStatusMessage {
            get {
                return this.operationStatusMessageField;
            }
            set {
                this.operationStatusMessageField = value;
                this.RaisePropertyChanged("OperationStatusMessage");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public int CustomerAddressId {
            get {
                return this.customerAddressIdField;
            }
            set {
                this.customerAddressIdField = value;
                this.RaisePropertyChanged("CustomerAddressId");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool CustomerAddressIdSpecified {
            get {
                return this.customerAddressIdFieldSpecified;
            }
            set {
                this.customerAddressIdFieldSpecified = value;
                this.RaisePropertyChanged("CustomerAddressIdSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string CustomerAddressSyncId {
            get {
                return this.customerAddressSyncIdField;
            }
            set {
                this.customerAddressSyncIdField = value;
                this.RaisePropertyChanged("CustomerAddressSyncId");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiCustomerOperationResult : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiOperationType operationField;
        
        private scSoapApiOperationStatusCode operationStatusCodeField;
        
        private string operationStatusMessageField;
        
        private int customerIdField;
        
        private bool customerIdFieldSpecified;
        
        private string customerSyncIdField;
        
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
        public scSoapApiOperationStatusCode OperationStatusCode {
            get {
                return this.operationStatusCodeField;
            }
            set {
                this.operationStatusCodeField = value;
                this.RaisePropertyChanged("OperationStatusCode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string OperationStatusMessage {
            get {
                return this.operationStatusMessageField;
            }
            set {
                this.operationStatusMessageField = value;
                this.RaisePropertyChanged("OperationStatusMessage");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public int CustomerId {
            get {
                return this.customerIdField;
            }
            set {
                this.customerIdField = value;
                this.RaisePropertyChanged("CustomerId");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool CustomerIdSpecified {
            get {
                return this.customerIdFieldSpecified;
            }
            set {
                this.customerIdFieldSpecified = value;
                this.RaisePropertyChanged("CustomerIdSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string CustomerSyncId {
            get {
                return this.customerSyncIdField;
            }
            set {
                this.customerSyncIdField = value;
                this.RaisePropertyChanged("CustomerSyncId");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiOrderOperation : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiOperationType operationField;
        
        private scSoapApiOrder orderField;
        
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
        public scSoapApiOrder Order {
            get {
                return this.orderField;
            }
            set {
                this.orderField = value;
                this.RaisePropertyChanged("Order");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiOrder : object, System.ComponentModel.INotifyPropertyChanged {
        
        private int orderIdField;
        
        private int orderStatusField;
        
        private bool orderStatusFieldSpecified;
        
        private System.DateTime orderTimestampField;
        
        private bool orderTimestampFieldSpecified;
        
        private scSoapApiOrderPaymentStatus orderPaymentStatusField;
        
        private bool orderPaymentStatusFieldSpecified;
        
        private string orderCustomerInstructionsField;
        
        private string orderCustomerEmailField;
        
        private string orderShippingTrackingNoField;
        
        private string orderShippingModuleNameField;
        
        private string orderCustomerLanguageShippingModuleNameField;
        
        private string orderShippingMethodNameField;
        
        private string orderCustomerLanguageShippingMethodNameField;
        
        private string orderPaymentModuleNameField;
        
        private string orderCustomerLanguagePaymentModuleNameField;
        
        private string orderPaymentModuleIntegrationField;
        
        private string orderPaymentNotesField;
        
        private string orderPaymentTransactionNoField;
        
        private string orderCheckoutModuleNameField;
        
        private string orderCustomerLanguageCheckoutModuleNameField;
        
        private string orderCouponCodeField;
        
        private decimal orderTotalField;
        
        private bool orderTotalFieldSpecified;
        
        private string orderCurrencyCodeField;
        
        private decimal orderCustomerCurrencyTotalField;
        
        private bool orderCustomerCurrencyTotalFieldSpecified;
        
        private string orderCustomerCurrencyCodeField;
        
        private decimal orderTotalPayAmountField;
        
        private bool orderTotalPayAmountFieldSpecified;
        
        private string orderTotalPayCurrencyCodeField;
        
        private scSoapApiOrderAddress orderBillingAddressField;
        
        private scSoapApiOrderAddress orderShippingAddressField;
        
        private scSoapApiOrderItem[] orderItemsField;
        
        private scSoapApiOrderTotalLine[] orderTotalLinesField;
        
        private string orderCustomDataField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int OrderId {
            get {
                return this.orderIdField;
            }
            set {
                this.orderIdField = value;
                this.RaisePropertyChanged("OrderId");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public int OrderStatus {
            get {
                return this.orderStatusField;
            }
            set {
                this.orderStatusField = value;
                this.RaisePropertyChanged("OrderStatus");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderStatusSpecified {
            get {
                return this.orderStatusFieldSpecified;
            }
            set {
                this.orderStatusFieldSpecified = value;
                this.RaisePropertyChanged("OrderStatusSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public System.DateTime OrderTimestamp {
            get {
                return this.orderTimestampField;
            }
            set {
                this.orderTimestampField = value;
                this.RaisePropertyChanged("OrderTimestamp");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderTimestampSpecified {
            get {
                return this.orderTimestampFieldSpecified;
            }
            set {
                this.orderTimestampFieldSpecified = value;
                this.RaisePropertyChanged("OrderTimestampSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public scSoapApiOrderPaymentStatus OrderPaymentStatus {
            get {
                return this.orderPaymentStatusField;
            }
            set {
                this.orderPaymentStatusField = value;
                this.RaisePropertyChanged("OrderPaymentStatus");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderPaymentStatusSpecified {
            get {
                return this.orderPaymentStatusFieldSpecified;
            }
            set {
                this.orderPaymentStatusFieldSpecified = value;
                this.RaisePropertyChanged("OrderPaymentStatusSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string OrderCustomerInstructions {
            get {
                return this.orderCustomerInstructionsField;
            }
            set {
                this.orderCustomerInstructionsField = value;
                this.RaisePropertyChanged("OrderCustomerInstructions");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public string OrderCustomerEmail {
            get {
                return this.orderCustomerEmailField;
            }
            set {
                this.orderCustomerEmailField = value;
                this.RaisePropertyChanged("OrderCustomerEmail");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public string OrderShippingTrackingNo {
            get {
                return this.orderShippingTrackingNoField;
            }
            set {
                this.orderShippingTrackingNoField = value;
                this.RaisePropertyChanged("OrderShippingTrackingNo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public string OrderShippingModuleName {
            get {
                return this.orderShippingModuleNameField;
            }
            set {
                this.orderShippingModuleNameField = value;
                this.RaisePropertyChanged("OrderShippingModuleName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=8)]
        public string OrderCustomerLanguageShippingModuleName {
            get {
                return this.orderCustomerLanguageShippingModuleNameField;
            }
            set {
                this.orderCustomerLanguageShippingModuleNameField = value;
                this.RaisePropertyChanged("OrderCustomerLanguageShippingModuleName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=9)]
        public string OrderShippingMethodName {
            get {
                return this.orderShippingMethodNameField;
            }
            set {
                this.orderShippingMethodNameField = value;
                this.RaisePropertyChanged("OrderShippingMethodName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=10)]
        public string OrderCustomerLanguageShippingMethodName {
            get {
                return this.orderCustomerLanguageShippingMethodNameField;
            }
            set {
                this.orderCustomerLanguageShippingMethodNameField = value;
                this.RaisePropertyChanged("OrderCustomerLanguageShippingMethodName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=11)]
        public string OrderPaymentModuleName {
            get {
                return this.orderPaymentModuleNameField;
            }
            set {
                this.orderPaymentModuleNameField = value;
                this.RaisePropertyChanged("OrderPaymentModuleName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=12)]
        public string OrderCustomerLanguagePaymentModuleName {
            get {
                return this.orderCustomerLanguagePaymentModuleNameField;
            }
            set {
                this.orderCustomerLanguagePaymentModuleNameField = value;
                this.RaisePropertyChanged("OrderCustomerLanguagePaymentModuleName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=13)]
        public string OrderPaymentModuleIntegration {
            get {
                return this.orderPaymentModuleIntegrationField;
            }
            set {
                this.orderPaymentModuleIntegrationField = value;
                this.RaisePropertyChanged("OrderPaymentModuleIntegration");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=14)]
        public string OrderPaymentNotes {
            get {
                return this.orderPaymentNotesField;
            }
            set {
                this.orderPaymentNotesField = value;
                this.RaisePropertyChanged("OrderPaymentNotes");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=15)]
        public string OrderPaymentTransactionNo {
            get {
                return this.orderPaymentTransactionNoField;
            }
            set {
                this.orderPaymentTransactionNoField = value;
                this.RaisePropertyChanged("OrderPaymentTransactionNo");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=16)]
        public string OrderCheckoutModuleName {
            get {
                return this.orderCheckoutModuleNameField;
            }
            set {
                this.orderCheckoutModuleNameField = value;
                this.RaisePropertyChanged("OrderCheckoutModuleName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=17)]
        public string OrderCustomerLanguageCheckoutModuleName {
            get {
                return this.orderCustomerLanguageCheckoutModuleNameField;
            }
            set {
                this.orderCustomerLanguageCheckoutModuleNameField = value;
                this.RaisePropertyChanged("OrderCustomerLanguageCheckoutModuleName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=18)]
        public string OrderCouponCode {
            get {
                return this.orderCouponCodeField;
            }
            set {
                this.orderCouponCodeField = value;
                this.RaisePropertyChanged("OrderCouponCode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=19)]
        public decimal OrderTotal {
            get {
                return this.orderTotalField;
            }
            set {
                this.orderTotalField = value;
                this.RaisePropertyChanged("OrderTotal");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderTotalSpecified {
            get {
                return this.orderTotalFieldSpecified;
            }
            set {
                this.orderTotalFieldSpecified = value;
                this.RaisePropertyChanged("OrderTotalSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=20)]
        public string OrderCurrencyCode {
            get {
                return this.orderCurrencyCodeField;
            }
            set {
                this.orderCurrencyCodeField = value;
                this.RaisePropertyChanged("OrderCurrencyCode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=21)]
        public decimal OrderCustomerCurrencyTotal {
            get {
                return this.orderCustomerCurrencyTotalField;
            }
            set {
                this.orderCustomerCurrencyTotalField = value;
                this.RaisePropertyChanged("OrderCustomerCurrencyTotal");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderCustomerCurrencyTotalSpecified {
            get {
                return this.orderCustomerCurrencyTotalFieldSpecified;
            }
            set {
                this.orderCustomerCurrencyTotalFieldSpecified = value;
                this.RaisePropertyChanged("OrderCustomerCurrencyTotalSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=22)]
        public string OrderCustomerCurrencyCode {
            get {
                return this.orderCustomerCurrencyCodeField;
            }
            set {
                this.orderCustomerCurrencyCodeField = value;
                this.RaisePropertyChanged("OrderCustomerCurrencyCode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=23)]
        public decimal OrderTotalPayAmount {
            get {
                return this.orderTotalPayAmountField;
            }
            set {
                this.orderTotalPayAmountField = value;
                this.RaisePropertyChanged("OrderTotalPayAmount");
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OrderTotalPayAmountSpecified {
            get {
                return this.orderTotalPayAmountFieldSpecified;
            }
            set {
                this.orderTotalPayAmountFieldSpecified = value;
                this.RaisePropertyChanged("OrderTotalPayAmountSpecified");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=24)]
        public string OrderTotalPayCurrencyCode {
            get {
                return this.orderTotalPayCurrencyCodeField;
            }
            set {
                this.orderTotalPayCurrencyCodeField = value;
                this.RaisePropertyChanged("OrderTotalPayCurrencyCode");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=25)]
        public scSoapApiOrderAddress OrderBillingAddress {
            get {
                return this.orderBillingAddressField;
            }
            set {
                this.orderBillingAddressField = value;
                this.RaisePropertyChanged("OrderBillingAddress");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=26)]
        public scSoapApiOrderAddress OrderShippingAddress {
            get {
                return this.orderShippingAddressField;
            }
            set {
                this.orderShippingAddressField = value;
                this.RaisePropertyChanged("OrderShippingAddress");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("OrderItems", Order=27)]
        public scSoapApiOrderItem[] OrderItems {
            get {
                return this.orderItemsField;
            }
            set {
                this.orderItemsField = value;
                this.RaisePropertyChanged("OrderItems");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("OrderTotalLines", Order=28)]
        public scSoapApiOrderTotalLine[] OrderTotalLines {
            get {
                return this.orderTotalLinesField;
            }
            set {
                this.orderTotalLinesField = value;
                this.RaisePropertyChanged("OrderTotalLines");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=29)]
        public string OrderCustomData {
            get {
                return this.orderCustomDataField;
            }
            set {
                this.orderCustomDataField = value;
                this.RaisePropertyChanged("OrderCustomData");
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class scSoapApiOrderAddress : object, System.ComponentModel.INotifyPropertyChanged {
        
        private string addressFirstNameField;
        
        private string addressLastNameField;
        
        private string addressCompanyField;
        
        private string addressPhoneField;
        
        private string addressFaxField;
        
        private string addressStreet1Field;
        
        private string addressStreet2Field;
        
        private string addressCityField;
        
        private string addressStateField;
        
        private string addressCountryField;
        
        private string addressZipField;
        
        private string addressVatNumberField;
        
        private string addressCustomDataField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string AddressFirstName {
            get {
                return this.addressFirstNameField;
            }
            set {
                this.addressFirstNameField = value;
                this.RaisePropertyChanged("AddressFirstName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string AddressLastName {
            get {
                return this.addressLastNameField;
            }
            set {
                this.addressLastNameField = value;
                this.RaisePropertyChanged("AddressLastName");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string AddressCompany {
            get {
                return this.addressCompanyField;
            }
            set {
                this.addressCompanyField = value;
                this.RaisePropertyChanged("AddressCompany");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public string AddressPhone {
            get {
                return this.addressPhoneField;
            }
            set {
                this.addressPhoneField = value;
                this.RaisePropertyChanged("AddressPhone");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string AddressFax {
            get {
                return this.addressFaxField;
            }
            set {
                this.addressFaxField = value;
                this.RaisePropertyChanged("AddressFax");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public string AddressStreet1 {
            get {
                return this.addressStreet1Field;
            }
            set {
                this.addressStreet1Field = value;
                this.RaisePropertyChanged("AddressStreet1");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public string AddressStreet2 {
            get {
                return this.addressStreet2Field;
            }
            set {
                this.addressStreet2Field = value;
                this.RaisePropertyChanged("AddressStreet2");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public string AddressCity {
            get {
                return this.addressCityField;
            }
            set {
                this.addressCityField = value;
                this.RaisePropertyChanged("AddressCity");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=8)]
        public string AddressState {
            get {
                return this.addressStateField;
            }
            set {
                this.addressStateField = value;
                this.RaisePropertyChanged("AddressState");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=9)]
        public string AddressCountry {
            get {
                return this.addressCountryField;
            }
            set {
                this.addressCountryField = value;
                this.RaisePropertyChanged("AddressCountry");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=10)]
        public string AddressZip {
            get {
                return this.addressZipField;
            }
            set {
                this.addressZipField = value;
                this.RaisePropertyChanged("AddressZip");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=11)]
        public string AddressVatNumber {
            get {
                return this.addressVatNumberField;
            }
            set {
                this.addressVatNumberField = value;
                this.RaisePropertyChanged("AddressVatNumber");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=12)]
        public string AddressCustomData {
            get {
                return this.addressCustomDataField;
            }
            set {
                this.addressCustomDataField = value;
                this.RaisePropertyChanged("AddressCustomData");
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
