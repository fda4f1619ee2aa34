namespace ObviZa.SynchronizationService.ObviZaService {
    using System.Xml.Serialization;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiProductClassAttributeValueSyncInfoResult : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiOperationType operationField;
        
        private int productClassAttributeValueIdField;
        
        private bool productClassAttributeValueIdFieldSpecified;
        
        private string productClassAttributeValueSyncIdField;
        
        private string hashCodeField;
        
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
        public int ProductClassAttributeValueId {
            get {
                return this.productClassAttributeValueIdField;
            }
            set {
                this.productClassAttributeValueIdField = value;
                this.RaisePropertyChanged("ProductClassAttributeValueId");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ProductClassAttributeValueIdSpecified {
            get {
                return this.productClassAttributeValueIdFieldSpecified;
            }
            set {
                this.productClassAttributeValueIdFieldSpecified = value;
                this.RaisePropertyChanged("ProductClassAttributeValueIdSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string ProductClassAttributeValueSyncId {
            get {
                return this.productClassAttributeValueSyncIdField;
            }
            set {
                this.productClassAttributeValueSyncIdField = value;
                this.RaisePropertyChanged("ProductClassAttributeValueSyncId");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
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
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
