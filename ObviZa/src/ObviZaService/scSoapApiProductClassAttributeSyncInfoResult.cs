namespace ObviZa.SynchronizationService.ObviZaService {
    using System.Xml.Serialization;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public class scSoapApiProductClassAttributeSyncInfoResult : object, System.ComponentModel.INotifyPropertyChanged {
        
        private scSoapApiOperationType operationField;
        
        private int productClassAttributeIdField;
        
        private bool productClassAttributeIdFieldSpecified;
        
        private string productClassAttributeSyncIdField;
        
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
        public int ProductClassAttributeId {
            get {
                return this.productClassAttributeIdField;
            }
            set {
                this.productClassAttributeIdField = value;
                this.RaisePropertyChanged("ProductClassAttributeId");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ProductClassAttributeIdSpecified {
            get {
                return this.productClassAttributeIdFieldSpecified;
            }
            set {
                this.productClassAttributeIdFieldSpecified = value;
                this.RaisePropertyChanged("ProductClassAttributeIdSpecified");
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string ProductClassAttributeSyncId {
            get {
                return this.productClassAttributeSyncIdField;
            }
            set {
                this.productClassAttributeSyncIdField = value;
                this.RaisePropertyChanged("ProductClassAttributeSyncId");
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
