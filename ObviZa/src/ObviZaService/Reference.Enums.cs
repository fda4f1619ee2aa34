namespace ObviZa.SynchronizationService.ObviZaService {
    using System;
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiOperationType : int {
        
        INSERT,
        
        UPDATE,
        
        DELETE,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiOrderTotalLineType : int {
        
        SUBTOTAL,
        
        SHIPPING,
        
        SHIPPING_EXTRA_SERVICES,
        
        SURCHARGE,
        
        DISCOUNT,
        
        COUPON,
        
        TAX,
        
        POINTS,
        
        COD,
        
        OTHER,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiOrderPaymentStatus : int {
        
        PAYMENT_STATUS_NONE,
        
        PAYMENT_STATUS_AT_PROCESSOR,
        
        PAYMENT_STATUS_DECLINED,
        
        PAYMENT_STATUS_PENDING,
        
        PAYMENT_STATUS_AUTH,
        
        PAYMENT_STATUS_CAPTURE,
        
        PAYMENT_STATUS_PARTIAL_REFUND,
        
        PAYMENT_STATUS_REFUND,
        
        PAYMENT_STATUS_CHARGEBACK,
        
        PAYMENT_STATUS_OTHER,
        
        PAYMENT_STATUS_OFFLINE,
        
        PAYMENT_STATUS_PARTIAL_CAPTURE,
        
        PAYMENT_STATUS_VOID,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiOrderItemOptionPriceModType : int {
        
        NONE,
        
        AMOUNT,
        
        PERCENT,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiOrderItemOptionGroupType : int {
        
        PRICE_MODIFIER,
        
        VARIANT,
        
        USER_TEXT,
        
        USER_IMAGE,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiOptionPriceModType : int {
        
        NONE,
        
        AMOUNT,
        
        PERCENT,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiOptionGroupType : int {
        
        PRICE_MODIFIER,
        
        VARIANT,
        
        USER_TEXT,
        
        USER_IMAGE,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiOperationStatusCode : int {
        
        SUCCESS,
        
        EXCEPTION,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiLocalOptionPriceModType : int {
        
        NONE,
        
        AMOUNT,
        
        PERCENT,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiLocalOptionGroupType : int {
        
        PRICE_MODIFIER,
        
        VARIANT,
        
        USER_TEXT,
        
        USER_IMAGE,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiCustomerStatus : int {
        
        ACTIVE,
        
        DISABLED,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiAttributeValidator : int {
        
        NONE,
        
        NUMBER,
        
        ISBN,
        
        GTIN,
        
        MANUFACTURER_SKU,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiAttributeType : int {
        
        TEXT,
        
        TEXT_ML,
        
        SELECT,
        
        RADIO_BUTTONS,
        
        MULTIPLE_SELECT,
        
        CHECKBOX,
        
        SYSTEM_PRICE,
        
        SYSTEM_MANUFACTURER,
        
        SYSTEM_CATEGORY,
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/")]
    [System.SerializableAttribute()]
    public enum scSoapApiAttributeFilterWidget : int {
        
        NONE,
        
        MANUALLY_SET_INTERVALS,
        
        AUTOMATIC_INTERVALS,
        
        DRILLDOWN_AUTOMATIC_INTERVALS,
        
        SLIDER_INTERVAL,
        
        SELECT,
        
        LINKS,
        
        CHECKBOXES_OR,
        
        CHECKBOXES_AND,
        
        TEXT,
        
        CATEGORY,
        
        MANUFACTURER,
        
        CHECKBOX,
        
        COLOR,
        
        LINKS_COMPACT,
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://schemas.obviza.com/api/soap/v1/", ConfigurationName="ObviZaService.SoapApiServiceInterface")]
    public interface SoapApiServiceInterface {
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute()]
        [System.ServiceModel.FaultContractAttribute(typeof(scSoapApiException), Action="", Name="scSoapApiException")]
        startSyncTransactionResponse startSyncTransaction(startSyncTransactionRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute()]
        [System.ServiceModel.FaultContractAttribute(typeof(scSoapApiException), Action="", Name="scSoapApiException")]
        addSyncInfoResponse addSyncInfo(addSyncInfoRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute()]
        [System.ServiceModel.FaultContractAttribute(typeof(scSoapApiException), Action="", Name="scSoapApiException")]
        performSyncTransactionResponse performSyncTransaction(performSyncTransactionRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute()]
        [System.ServiceModel.FaultContractAttribute(typeof(scSoapApiException), Action="", Name="scSoapApiException")]
        getSyncTransactionResultsResponse getSyncTransactionResults(getSyncTransactionResultsRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute()]
        [System.ServiceModel.FaultContractAttribute(typeof(scSoapApiException), Action="", Name="scSoapApiException")]
        getSyncResponse getSync(getSyncRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute()]
        [System.ServiceModel.FaultContractAttribute(typeof(scSoapApiException), Action="", Name="scSoapApiException")]
        getResponse get(getRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute()]
        [System.ServiceModel.FaultContractAttribute(typeof(scSoapApiException), Action="", Name="scSoapApiException")]
        getOperationsLogResponse getOperationsLog(getOperationsLogRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute()]
        [System.ServiceModel.FaultContractAttribute(typeof(scSoapApiException), Action="", Name="scSoapApiException")]
        markOperationsLogSyncedResponse markOperationsLogSynced(markOperationsLogSyncedRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute()]
        [System.ServiceModel.FaultContractAttribute(typeof(scSoapApiException), Action="", Name="scSoapApiException")]
        modifyResponse modify(modifyRequest request);
    }
}
