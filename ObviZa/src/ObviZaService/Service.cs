namespace ObviZa.SynchronizationService.ObviZaService {
    using System;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class getRequest {
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiRequestHeader scSoapApiRequestHeader;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiGetRequest scSoapApiGetRequest;
        
        public getRequest() {
        }
        
        public getRequest(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiGetRequest scSoapApiGetRequest) {
            this.scSoapApiRequestHeader = scSoapApiRequestHeader;
            this.scSoapApiGetRequest = scSoapApiGetRequest;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class getResponse {
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiResponseHeader scSoapApiResponseHeader;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiGetResponse scSoapApiGetResponse;
        
        public getResponse() {
        }
        
        public getResponse(scSoapApiResponseHeader scSoapApiResponseHeader, scSoapApiGetResponse scSoapApiGetResponse) {
            this.scSoapApiResponseHeader = scSoapApiResponseHeader;
            this.scSoapApiGetResponse = scSoapApiGetResponse;
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiGetOperationsLogRequest : object, System.ComponentModel.INotifyPropertyChanged {
        
        private bool getOrderOperationsField;

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public bool GetOrderOperations {
            get {
                return this.getOrderOperationsField;
            }
            set {
                this.getOrderOperationsField = value;
                this.RaisePropertyChanged("GetOrderOperations");
            }
        }

        /// <remarks/>
        [field: System.NonSerializedAttribute()]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class getOperationsLogRequest {
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiRequestHeader scSoapApiRequestHeader;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiGetOperationsLogRequest scSoapApiGetOperationsLogRequest;
        
        public getOperationsLogRequest() {
        }
        
        public getOperationsLogRequest(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiGetOperationsLogRequest scSoapApiGetOperationsLogRequest) {
            this.scSoapApiRequestHeader = scSoapApiRequestHeader;
            this.scSoapApiGetOperationsLogRequest = scSoapApiGetOperationsLogRequest;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class getOperationsLogResponse {
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiResponseHeader scSoapApiResponseHeader;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        [System.Xml.Serialization.XmlArrayItemAttribute("Order", IsNullable=false)]
        public scSoapApiOperationsLogOrder[] scSoapApiGetOperationsLogResponse;
        
        public getOperationsLogResponse() {
        }
        
        public getOperationsLogResponse(scSoapApiResponseHeader scSoapApiResponseHeader, scSoapApiOperationsLogOrder[] scSoapApiGetOperationsLogResponse) {
            this.scSoapApiResponseHeader = scSoapApiResponseHeader;
            this.scSoapApiGetOperationsLogResponse = scSoapApiGetOperationsLogResponse;
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiMarkOperationsLogSyncedResponse : object, System.ComponentModel.INotifyPropertyChanged {
        
        /// <remarks/>
        [field: System.NonSerializedAttribute()]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class markOperationsLogSyncedRequest {
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiRequestHeader scSoapApiRequestHeader;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        [System.Xml.Serialization.XmlArrayItemAttribute("Order", IsNullable=false)]
        public scSoapApiOperationsLogSyncedOrder[] scSoapApiMarkOperationsLogSyncedRequest;
        
        public markOperationsLogSyncedRequest() {
        }
        
        public markOperationsLogSyncedRequest(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiOperationsLogSyncedOrder[] scSoapApiMarkOperationsLogSyncedRequest) {
            this.scSoapApiRequestHeader = scSoapApiRequestHeader;
            this.scSoapApiMarkOperationsLogSyncedRequest = scSoapApiMarkOperationsLogSyncedRequest;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class markOperationsLogSyncedResponse {
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiResponseHeader scSoapApiResponseHeader;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiMarkOperationsLogSyncedResponse scSoapApiMarkOperationsLogSyncedResponse;
        
        public markOperationsLogSyncedResponse() {
        }
        
        public markOperationsLogSyncedResponse(scSoapApiResponseHeader scSoapApiResponseHeader, scSoapApiMarkOperationsLogSyncedResponse scSoapApiMarkOperationsLogSyncedResponse) {
            this.scSoapApiResponseHeader = scSoapApiResponseHeader;
            this.scSoapApiMarkOperationsLogSyncedResponse = scSoapApiMarkOperationsLogSyncedResponse;
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiModifyRequest : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiCustomerOperation[] customerOperationField;
        
        private scSoapApiCustomerAddressOperation[] customerAddressOperationField;
        
        private scSoapApiCustomerGroupOperation[] customerGroupOperationField;
        
        private scSoapApiCategoryOperation[] categoryOperationField;
        
        private scSoapApiManufacturerOperation[] manufacturerOperationField;
        
        private scSoapApiProductClassOperation[] productClassOperationField;
        
        private scSoapApiProductClassXAttributeOperation[] productClassXAttributeOperationField;
        
        private scSoapApiAttributeOperation[] attributeOperationField;
        
        private scSoapApiAttributeOptionOperation[] attributeOptionOperationField;
        
        private scSoapApiAttributeIntervalOperation[] attributeIntervalOperationField;
        
        private scSoapApiProductAttributeValueOperation[] productAttributeValueOperationField;
        
        private scSoapApiProductOperation[] productOperationField;
        
        private scSoapApiProductImageOperation[] productImageOperationField;
        
        private scSoapApiProductFileOperation[] productFileOperationField;
        
        private scSoapApiBundleProductOperation[] bundleProductOperationField;
        
        private scSoapApiLocalOptionGroupOperation[] localOptionGroupOperationField;
        
        private scSoapApiLocalOptionOperation[] localOptionOperationField;
        
        private scSoapApiOptionGroupOperation[] optionGroupOperationField;
        
        private scSoapApiOptionOperation[] optionOperationField;
        
        private scSoapApiProductVariantOperation[] productVariantOperationField;
        
        private scSoapApiRelatedProductOperation[] relatedProductOperationField;
        
        private scSoapApiOrderOperation[] orderOperationField;
        
        private bool allowPartialSuccessField;

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CustomerOperation", Order=0)]
        public scSoapApiCustomerOperation[] CustomerOperation {
            get {
                return this.customerOperationField;
            }
            set {
                this.customerOperationField = value;
                this.RaisePropertyChanged("CustomerOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CustomerAddressOperation", Order=1)]
        public scSoapApiCustomerAddressOperation[] CustomerAddressOperation {
            get {
                return this.customerAddressOperationField;
            }
            set {
                this.customerAddressOperationField = value;
                this.RaisePropertyChanged("CustomerAddressOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CustomerGroupOperation", Order=2)]
        public scSoapApiCustomerGroupOperation[] CustomerGroupOperation {
            get {
                return this.customerGroupOperationField;
            }
            set {
                this.customerGroupOperationField = value;
                this.RaisePropertyChanged("CustomerGroupOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CategoryOperation", Order=3)]
        public scSoapApiCategoryOperation[] CategoryOperation {
            get {
                return this.categoryOperationField;
            }
            set {
                this.categoryOperationField = value;
                this.RaisePropertyChanged("CategoryOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ManufacturerOperation", Order=4)]
        public scSoapApiManufacturerOperation[] ManufacturerOperation {
            get {
                return this.manufacturerOperationField;
            }
            set {
                this.manufacturerOperationField = value;
                this.RaisePropertyChanged("ManufacturerOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductClassOperation", Order=5)]
        public scSoapApiProductClassOperation[] ProductClassOperation {
            get {
                return this.productClassOperationField;
            }
            set {
                this.productClassOperationField = value;
                this.RaisePropertyChanged("ProductClassOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductClassXAttributeOperation", Order=6)]
        public scSoapApiProductClassXAttributeOperation[] ProductClassXAttributeOperation {
            get {
                return this.productClassXAttributeOperationField;
            }
            set {
                this.productClassXAttributeOperationField = value;
                this.RaisePropertyChanged("ProductClassXAttributeOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeOperation", Order=7)]
        public scSoapApiAttributeOperation[] AttributeOperation {
            get {
                return this.attributeOperationField;
            }
            set {
                this.attributeOperationField = value;
                this.RaisePropertyChanged("AttributeOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeOptionOperation", Order=8)]
        public scSoapApiAttributeOptionOperation[] AttributeOptionOperation {
            get {
                return this.attributeOptionOperationField;
            }
            set {
                this.attributeOptionOperationField = value;
                this.RaisePropertyChanged("AttributeOptionOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeIntervalOperation", Order=9)]
        public scSoapApiAttributeIntervalOperation[] AttributeIntervalOperation {
            get {
                return this.attributeIntervalOperationField;
            }
            set {
                this.attributeIntervalOperationField = value;
                this.RaisePropertyChanged("AttributeIntervalOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductAttributeValueOperation", Order=10)]
        public scSoapApiProductAttributeValueOperation[] ProductAttributeValueOperation {
            get {
                return this.productAttributeValueOperationField;
            }
            set {
                this.productAttributeValueOperationField = value;
                this.RaisePropertyChanged("ProductAttributeValueOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductOperation", Order=11)]
        public scSoapApiProductOperation[] ProductOperation {
            get {
                return this.productOperationField;
            }
            set {
                this.productOperationField = value;
                this.RaisePropertyChanged("ProductOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductImageOperation", Order=12)]
        public scSoapApiProductImageOperation[] ProductImageOperation {
            get {
                return this.productImageOperationField;
            }
            set {
                this.productImageOperationField = value;
                this.RaisePropertyChanged("ProductImageOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductFileOperation", Order=13)]
        public scSoapApiProductFileOperation[] ProductFileOperation {
            get {
                return this.productFileOperationField;
            }
            set {
                this.productFileOperationField = value;
                this.RaisePropertyChanged("ProductFileOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("BundleProductOperation", Order=14)]
        public scSoapApiBundleProductOperation[] BundleProductOperation {
            get {
                return this.bundleProductOperationField;
            }
            set {
                this.bundleProductOperationField = value;
                this.RaisePropertyChanged("BundleProductOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("LocalOptionGroupOperation", Order=15)]
        public scSoapApiLocalOptionGroupOperation[] LocalOptionGroupOperation {
            get {
                return this.localOptionGroupOperationField;
            }
            set {
                this.localOptionGroupOperationField = value;
                this.RaisePropertyChanged("LocalOptionGroupOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("LocalOptionOperation", Order=16)]
        public scSoapApiLocalOptionOperation[] LocalOptionOperation {
            get {
                return this.localOptionOperationField;
            }
            set {
                this.localOptionOperationField = value;
                this.RaisePropertyChanged("LocalOptionOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("OptionGroupOperation", Order=17)]
        public scSoapApiOptionGroupOperation[] OptionGroupOperation {
            get {
                return this.optionGroupOperationField;
            }
            set {
                this.optionGroupOperationField = value;
                this.RaisePropertyChanged("OptionGroupOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("OptionOperation", Order=18)]
        public scSoapApiOptionOperation[] OptionOperation {
            get {
                return this.optionOperationField;
            }
            set {
                this.optionOperationField = value;
                this.RaisePropertyChanged("OptionOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductVariantOperation", Order=19)]
        public scSoapApiProductVariantOperation[] ProductVariantOperation {
            get {
                return this.productVariantOperationField;
            }
            set {
                this.productVariantOperationField = value;
                this.RaisePropertyChanged("ProductVariantOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("RelatedProductOperation", Order=20)]
        public scSoapApiRelatedProductOperation[] RelatedProductOperation {
            get {
                return this.relatedProductOperationField;
            }
            set {
                this.relatedProductOperationField = value;
                this.RaisePropertyChanged("RelatedProductOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("OrderOperation", Order=21)]
        public scSoapApiOrderOperation[] OrderOperation {
            get {
                return this.orderOperationField;
            }
            set {
                this.orderOperationField = value;
                this.RaisePropertyChanged("OrderOperation");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=22)]
        public bool AllowPartialSuccess {
            get {
                return this.allowPartialSuccessField;
            }
            set {
                this.allowPartialSuccessField = value;
                this.RaisePropertyChanged("AllowPartialSuccess");
            }
        }

        /// <remarks/>
        [field: System.NonSerializedAttribute()]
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
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public partial class scSoapApiModifyResponse : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiCustomerOperationResult[] customerOperationResultField;
        
        private scSoapApiCustomerAddressOperationResult[] customerAddressOperationResultField;
        
        private scSoapApiCustomerGroupOperationResult[] customerGroupOperationResultField;
        
        private scSoapApiCategoryOperationResult[] categoryOperationResultField;
        
        private scSoapApiManufacturerOperationResult[] manufacturerOperationResultField;
        
        private scSoapApiProductClassOperationResult[] productClassOperationResultField;
        
        private scSoapApiProductClassXAttributeOperationResult[] productClassXAttributeOperationResultField;
        
        private scSoapApiAttributeOperationResult[] attributeOperationResultField;
        
        private scSoapApiAttributeOptionOperationResult[] attributeOptionOperationResultField;
        
        private scSoapApiAttributeIntervalOperationResult[] attributeIntervalOperationResultField;
        
        private scSoapApiProductAttributeValueOperationResult[] productAttributeValueOperationResultField;
        
        private scSoapApiProductOperationResult[] productOperationResultField;
        
        private scSoapApiProductImageOperationResult[] productImageOperationResultField;
        
        private scSoapApiProductFileOperationResult[] productFileOperationResultField;
        
        private scSoapApiBundleProductOperationResult[] bundleProductOperationResultField;
        
        private scSoapApiLocalOptionGroupOperationResult[] localOptionGroupOperationResultField;
        
        private scSoapApiLocalOptionOperationResult[] localOptionOperationResultField;
        
        private scSoapApiOptionGroupOperationResult[] optionGroupOperationResultField;
        
        private scSoapApiOptionOperationResult[] optionOperationResultField;
        
        private scSoapApiProductVariantOperationResult[] productVariantOperationResultField;
        
        private scSoapApiRelatedProductOperationResult[] relatedProductOperationResultField;
        
        private scSoapApiOrderOperationResult[] orderOperationResultField;

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CustomerOperationResult", Order=0)]
        public scSoapApiCustomerOperationResult[] CustomerOperationResult {
            get {
                return this.customerOperationResultField;
            }
            set {
                this.customerOperationResultField = value;
                this.RaisePropertyChanged("CustomerOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CustomerAddressOperationResult", Order=1)]
        public scSoapApiCustomerAddressOperationResult[] CustomerAddressOperationResult {
            get {
                return this.customerAddressOperationResultField;
            }
            set {
                this.customerAddressOperationResultField = value;
                this.RaisePropertyChanged("CustomerAddressOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CustomerGroupOperationResult", Order=2)]
        public scSoapApiCustomerGroupOperationResult[] CustomerGroupOperationResult {
            get {
                return this.customerGroupOperationResultField;
            }
            set {
                this.customerGroupOperationResultField = value;
                this.RaisePropertyChanged("CustomerGroupOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("CategoryOperationResult", Order=3)]
        public scSoapApiCategoryOperationResult[] CategoryOperationResult {
            get {
                return this.categoryOperationResultField;
            }
            set {
                this.categoryOperationResultField = value;
                this.RaisePropertyChanged("CategoryOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ManufacturerOperationResult", Order=4)]
        public scSoapApiManufacturerOperationResult[] ManufacturerOperationResult {
            get {
                return this.manufacturerOperationResultField;
            }
            set {
                this.manufacturerOperationResultField = value;
                this.RaisePropertyChanged("ManufacturerOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductClassOperationResult", Order=5)]
        public scSoapApiProductClassOperationResult[] ProductClassOperationResult {
            get {
                return this.productClassOperationResultField;
            }
            set {
                this.productClassOperationResultField = value;
                this.RaisePropertyChanged("ProductClassOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductClassXAttributeOperationResult", Order=6)]
        public scSoapApiProductClassXAttributeOperationResult[] ProductClassXAttributeOperationResult {
            get {
                return this.productClassXAttributeOperationResultField;
            }
            set {
                this.productClassXAttributeOperationResultField = value;
                this.RaisePropertyChanged("ProductClassXAttributeOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeOperationResult", Order=7)]
        public scSoapApiAttributeOperationResult[] AttributeOperationResult {
            get {
                return this.attributeOperationResultField;
            }
            set {
                this.attributeOperationResultField = value;
                this.RaisePropertyChanged("AttributeOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeOptionOperationResult", Order=8)]
        public scSoapApiAttributeOptionOperationResult[] AttributeOptionOperationResult {
            get {
                return this.attributeOptionOperationResultField;
            }
            set {
                this.attributeOptionOperationResultField = value;
                this.RaisePropertyChanged("AttributeOptionOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("AttributeIntervalOperationResult", Order=9)]
        public scSoapApiAttributeIntervalOperationResult[] AttributeIntervalOperationResult {
            get {
                return this.attributeIntervalOperationResultField;
            }
            set {
                this.attributeIntervalOperationResultField = value;
                this.RaisePropertyChanged("AttributeIntervalOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductAttributeValueOperationResult", Order=10)]
        public scSoapApiProductAttributeValueOperationResult[] ProductAttributeValueOperationResult {
            get {
                return this.productAttributeValueOperationResultField;
            }
            set {
                this.productAttributeValueOperationResultField = value;
                this.RaisePropertyChanged("ProductAttributeValueOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductOperationResult", Order=11)]
        public scSoapApiProductOperationResult[] ProductOperationResult {
            get {
                return this.productOperationResultField;
            }
            set {
                this.productOperationResultField = value;
                this.RaisePropertyChanged("ProductOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductImageOperationResult", Order=12)]
        public scSoapApiProductImageOperationResult[] ProductImageOperationResult {
            get {
                return this.productImageOperationResultField;
            }
            set {
                this.productImageOperationResultField = value;
                this.RaisePropertyChanged("ProductImageOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductFileOperationResult", Order=13)]
        public scSoapApiProductFileOperationResult[] ProductFileOperationResult {
            get {
                return this.productFileOperationResultField;
            }
            set {
                this.productFileOperationResultField = value;
                this.RaisePropertyChanged("ProductFileOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("BundleProductOperationResult", Order=14)]
        public scSoapApiBundleProductOperationResult[] BundleProductOperationResult {
            get {
                return this.bundleProductOperationResultField;
            }
            set {
                this.bundleProductOperationResultField = value;
                this.RaisePropertyChanged("BundleProductOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("LocalOptionGroupOperationResult", Order=15)]
        public scSoapApiLocalOptionGroupOperationResult[] LocalOptionGroupOperationResult {
            get {
                return this.localOptionGroupOperationResultField;
            }
            set {
                this.localOptionGroupOperationResultField = value;
                this.RaisePropertyChanged("LocalOptionGroupOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("LocalOptionOperationResult", Order=16)]
        public scSoapApiLocalOptionOperationResult[] LocalOptionOperationResult {
            get {
                return this.localOptionOperationResultField;
            }
            set {
                this.localOptionOperationResultField = value;
                this.RaisePropertyChanged("LocalOptionOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("OptionGroupOperationResult", Order=17)]
        public scSoapApiOptionGroupOperationResult[] OptionGroupOperationResult {
            get {
                return this.optionGroupOperationResultField;
            }
            set {
                this.optionGroupOperationResultField = value;
                this.RaisePropertyChanged("OptionGroupOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("OptionOperationResult", Order=18)]
        public scSoapApiOptionOperationResult[] OptionOperationResult {
            get {
                return this.optionOperationResultField;
            }
            set {
                this.optionOperationResultField = value;
                this.RaisePropertyChanged("OptionOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ProductVariantOperationResult", Order=19)]
        public scSoapApiProductVariantOperationResult[] ProductVariantOperationResult {
            get {
                return this.productVariantOperationResultField;
            }
            set {
                this.productVariantOperationResultField = value;
                this.RaisePropertyChanged("ProductVariantOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("RelatedProductOperationResult", Order=20)]
        public scSoapApiRelatedProductOperationResult[] RelatedProductOperationResult {
            get {
                return this.relatedProductOperationResultField;
            }
            set {
                this.relatedProductOperationResultField = value;
                this.RaisePropertyChanged("RelatedProductOperationResult");
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("OrderOperationResult", Order=21)]
        public scSoapApiOrderOperationResult[] OrderOperationResult {
            get {
                return this.orderOperationResultField;
            }
            set {
                this.orderOperationResultField = value;
                this.RaisePropertyChanged("OrderOperationResult");
            }
        }

        /// <remarks/>
        [field: System.NonSerializedAttribute()]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <remarks/>
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class modifyRequest {
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiRequestHeader scSoapApiRequestHeader;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/", Order=0)]
        public scSoapApiModifyRequest scSoapApiModifyRequest;
        
        public modifyRequest() {
        }
        
        public modifyRequest(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiModifyRequest scSoapApiModifyRequest) {
            this.scSoapApiRequestHeader = scSoapApiRequestHeader;
            this.scSoapApiModifyRequest = scSoapApiModifyRequest;
        }
    }
}
