namespace ObviZa.SynchronizationService.ObviZaService {
    using System;
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System.ComponentModel;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiGetSyncTransactionResultsResponse : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiCustomerSyncInfoResult[] customerSyncInfoResultField;
        
        private scSoapApiCustomerAddressSyncInfoResult[] customerAddressSyncInfoResultField;
        
        private scSoapApiCustomerGroupSyncInfoResult[] customerGroupSyncInfoResultField;
        
        private scSoapApiCategorySyncInfoResult[] categorySyncInfoResultField;
        
        private scSoapApiManufacturerSyncInfoResult[] manufacturerSyncInfoResultField;
        
        private scSoapApiProductClassSyncInfoResult[] productClassSyncInfoResultField;
        
        private scSoapApiProductClassXAttributeSyncInfoResult[] productClassXAttributeSyncInfoResultField;
        
        private scSoapApiAttributeSyncInfoResult[] attributeSyncInfoResultField;
        
        private scSoapApiAttributeOptionSyncInfoResult[] attributeOptionSyncInfoResultField;
        
        private scSoapApiAttributeIntervalSyncInfoResult[] attributeIntervalSyncInfoResultField;
        
        private scSoapApiProductAttributeValueSyncInfoResult[] productAttributeValueSyncInfoResultField;
        
        private scSoapApiProductImageSyncInfoResult[] productImageSyncInfoResultField;
        
        private scSoapApiProductFileSyncInfoResult[] productFileSyncInfoResultField;
        
        private scSoapApiProductSyncInfoResult[] productSyncInfoResultField;
        
        private scSoapApiBundleProductSyncInfoResult[] bundleProductSyncInfoResultField;
        
        private scSoapApiLocalOptionSyncInfoResult[] localOptionSyncInfoResultField;
        
        private scSoapApiLocalOptionGroupSyncInfoResult[] localOptionGroupSyncInfoResultField;
        
        private scSoapApiOptionGroupSyncInfoResult[] optionGroupSyncInfoResultField;
        
        private scSoapApiOptionSyncInfoResult[] optionSyncInfoResultField;
        
        private scSoapApiProductVariantSyncInfoResult[] productVariantSyncInfoResultField;
        
        private scSoapApiRelatedProductSyncInfoResult[] relatedProductSyncInfoResultField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CustomerSyncInfoResult", Order=0)]
        public scSoapApiCustomerSyncInfoResult[] CustomerSyncInfoResult {
            get {
                return this.customerSyncInfoResultField;
            }
            set {
                this.customerSyncInfoResultField = value;
                this.RaisePropertyChanged("CustomerSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CustomerAddressSyncInfoResult", Order=1)]
        public scSoapApiCustomerAddressSyncInfoResult[] CustomerAddressSyncInfoResult {
            get {
                return this.customerAddressSyncInfoResultField;
            }
            set {
                this.customerAddressSyncInfoResultField = value;
                this.RaisePropertyChanged("CustomerAddressSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CustomerGroupSyncInfoResult", Order=2)]
        public scSoapApiCustomerGroupSyncInfoResult[] CustomerGroupSyncInfoResult {
            get {
                return this.customerGroupSyncInfoResultField;
            }
            set {
                this.customerGroupSyncInfoResultField = value;
                this.RaisePropertyChanged("CustomerGroupSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CategorySyncInfoResult", Order=3)]
        public scSoapApiCategorySyncInfoResult[] CategorySyncInfoResult {
            get {
                return this.categorySyncInfoResultField;
            }
            set {
                this.categorySyncInfoResultField = value;
                this.RaisePropertyChanged("CategorySyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ManufacturerSyncInfoResult", Order=4)]
        public scSoapApiManufacturerSyncInfoResult[] ManufacturerSyncInfoResult {
            get {
                return this.manufacturerSyncInfoResultField;
            }
            set {
                this.manufacturerSyncInfoResultField = value;
                this.RaisePropertyChanged("ManufacturerSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductClassSyncInfoResult", Order=5)]
        public scSoapApiProductClassSyncInfoResult[] ProductClassSyncInfoResult {
            get {
                return this.productClassSyncInfoResultField;
            }
            set {
                this.productClassSyncInfoResultField = value;
                this.RaisePropertyChanged("ProductClassSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductClassXAttributeSyncInfoResult", Order=6)]
        public scSoapApiProductClassXAttributeSyncInfoResult[] ProductClassXAttributeSyncInfoResult {
            get {
                return this.productClassXAttributeSyncInfoResultField;
            }
            set {
                this.productClassXAttributeSyncInfoResultField = value;
                this.RaisePropertyChanged("ProductClassXAttributeSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeSyncInfoResult", Order=7)]
        public scSoapApiAttributeSyncInfoResult[] AttributeSyncInfoResult {
            get {
                return this.attributeSyncInfoResultField;
            }
            set {
                this.attributeSyncInfoResultField = value;
                this.RaisePropertyChanged("AttributeSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeOptionSyncInfoResult", Order=8)]
        public scSoapApiAttributeOptionSyncInfoResult[] AttributeOptionSyncInfoResult {
            get {
                return this.attributeOptionSyncInfoResultField;
            }
            set {
                this.attributeOptionSyncInfoResultField = value;
                this.RaisePropertyChanged("AttributeOptionSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeIntervalSyncInfoResult", Order=9)]
        public scSoapApiAttributeIntervalSyncInfoResult[] AttributeIntervalSyncInfoResult {
            get {
                return this.attributeIntervalSyncInfoResultField;
            }
            set {
                this.attributeIntervalSyncInfoResultField = value;
                this.RaisePropertyChanged("AttributeIntervalSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductAttributeValueSyncInfoResult", Order=10)]
        public scSoapApiProductAttributeValueSyncInfoResult[] ProductAttributeValueSyncInfoResult {
            get {
                return this.productAttributeValueSyncInfoResultField;
            }
            set {
                this.productAttributeValueSyncInfoResultField = value;
                this.RaisePropertyChanged("ProductAttributeValueSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductImageSyncInfoResult", Order=11)]
        public scSoapApiProductImageSyncInfoResult[] ProductImageSyncInfoResult {
            get {
                return this.productImageSyncInfoResultField;
            }
            set {
                this.productImageSyncInfoResultField = value;
                this.RaisePropertyChanged("ProductImageSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductFileSyncInfoResult", Order=12)]
        public scSoapApiProductFileSyncInfoResult[] ProductFileSyncInfoResult {
            get {
                return this.productFileSyncInfoResultField;
            }
            set {
                this.productFileSyncInfoResultField = value;
                this.RaisePropertyChanged("ProductFileSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductSyncInfoResult", Order=13)]
        public scSoapApiProductSyncInfoResult[] ProductSyncInfoResult {
            get {
                return this.productSyncInfoResultField;
            }
            set {
                this.productSyncInfoResultField = value;
                this.RaisePropertyChanged("ProductSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("BundleProductSyncInfoResult", Order=14)]
        public scSoapApiBundleProductSyncInfoResult[] BundleProductSyncInfoResult {
            get {
                return this.bundleProductSyncInfoResultField;
            }
            set {
                this.bundleProductSyncInfoResultField = value;
                this.RaisePropertyChanged("BundleProductSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("LocalOptionSyncInfoResult", Order=15)]
        public scSoapApiLocalOptionSyncInfoResult[] LocalOptionSyncInfoResult {
            get {
                return this.localOptionSyncInfoResultField;
            }
            set {
                this.localOptionSyncInfoResultField = value;
                this.RaisePropertyChanged("LocalOptionSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("LocalOptionGroupSyncInfoResult", Order=16)]
        public scSoapApiLocalOptionGroupSyncInfoResult[] LocalOptionGroupSyncInfoResult {
            get {
                return this.localOptionGroupSyncInfoResultField;
            }
            set {
                this.localOptionGroupSyncInfoResultField = value;
                this.RaisePropertyChanged("LocalOptionGroupSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("OptionGroupSyncInfoResult", Order=17)]
        public scSoapApiOptionGroupSyncInfoResult[] OptionGroupSyncInfoResult {
            get {
                return this.optionGroupSyncInfoResultField;
            }
            set {
                this.optionGroupSyncInfoResultField = value;
                this.RaisePropertyChanged("OptionGroupSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("OptionSyncInfoResult", Order=18)]
        public scSoapApiOptionSyncInfoResult[] OptionSyncInfoResult {
            get {
                return this.optionSyncInfoResultField;
            }
            set {
                this.optionSyncInfoResultField = value;
                this.RaisePropertyChanged("OptionSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductVariantSyncInfoResult", Order=19)]
        public scSoapApiProductVariantSyncInfoResult[] ProductVariantSyncInfoResult {
            get {
                return this.productVariantSyncInfoResultField;
            }
            set {
                this.productVariantSyncInfoResultField = value;
                this.RaisePropertyChanged("ProductVariantSyncInfoResult");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("RelatedProductSyncInfoResult", Order=20)]
        public scSoapApiRelatedProductSyncInfoResult[] RelatedProductSyncInfoResult {
            get {
                return this.relatedProductSyncInfoResultField;
            }
            set {
                this.relatedProductSyncInfoResultField = value;
                this.RaisePropertyChanged("RelatedProductSyncInfoResult");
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

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class getSyncTransactionResultsRequest {
        
        /// <remarks/>
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiRequestHeader scSoapApiRequestHeader;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiGetSyncTransactionResultsRequest scSoapApiGetSyncTransactionResultsRequest;
        
        public getSyncTransactionResultsRequest() {
        }
        
        public getSyncTransactionResultsRequest(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiGetSyncTransactionResultsRequest scSoapApiGetSyncTransactionResultsRequest) {
            this.scSoapApiRequestHeader = scSoapApiRequestHeader;
            this.scSoapApiGetSyncTransactionResultsRequest = scSoapApiGetSyncTransactionResultsRequest;
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class getSyncTransactionResultsResponse {
        
        /// <remarks/>
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiResponseHeader scSoapApiResponseHeader;
        
        /// <remarks/>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiGetSyncTransactionResultsResponse scSoapApiGetSyncTransactionResultsResponse;
        
        public getSyncTransactionResultsResponse() {
        }
        
        public getSyncTransactionResultsResponse(scSoapApiResponseHeader scSoapApiResponseHeader, scSoapApiGetSyncTransactionResultsResponse scSoapApiGetSyncTransactionResultsResponse) {
            this.scSoapApiResponseHeader = scSoapApiResponseHeader;
            this.scSoapApiGetSyncTransactionResultsResponse = scSoapApiGetSyncTransactionResultsResponse;
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiSyncRequest : object, System.ComponentModel.INotifyPropertyChanged {
        
        private bool returnNonSyncedField;
        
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
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public bool ReturnNonSynced {
            get {
                return this.returnNonSyncedField;
            }
            set {
                this.returnNonSyncedField = value;
                this.RaisePropertyChanged("ReturnNonSynced");
            }
        }
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        
        /// <remarks/>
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
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
