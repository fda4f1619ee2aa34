namespace ObviZa.SynchronizationService.ObviZaService {
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4927")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    public enum scSoapApiProductClassAttributeValidator {
        
        /// <remarks/>
        NONE,
        
        /// <remarks/>
        NUMBER,
    }
}
