namespace ObviZa.SynchronizationService.ObviZaService
{
    [System.ServiceModel.MessageContract(IsWrapped = false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class modifyResponse
    {

        [System.ServiceModel.MessageHeaderAttribute(Namespace = "http://schemas.obviza.com/api/soap/v1/")]
        public scSoapApiResponseHeader scSoapApiResponseHeader;

        [System.ServiceModel.MessageBodyMember(Namespace = "http://schemas.obviza.com/api/soap/v1/", Order = 0)]
        public scSoapApiModifyResponse scSoapApiModifyResponse;

        public modifyResponse()
        {
        }

        public modifyResponse(scSoapApiResponseHeader scSoapApiResponseHeader, scSoapApiModifyResponse scSoapApiModifyResponse)
        {
            this.scSoapApiResponseHeader = scSoapApiResponseHeader;
            this.scSoapApiModifyResponse = scSoapApiModifyResponse;
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class SoapApiServiceInterfaceClient : System.ServiceModel.ClientBase<SoapApiServiceInterface>, SoapApiServiceInterface
    {

        public SoapApiServiceInterfaceClient()
        {
        }

        public SoapApiServiceInterfaceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName)
        {
        }

        public SoapApiServiceInterfaceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }

        public SoapApiServiceInterfaceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }

        public SoapApiServiceInterfaceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress)
        {
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ObviZa.SynchronizationService.ObviZaService.startSyncTransactionResponse ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface.startSyncTransaction(ObviZa.SynchronizationService.ObviZaService.startSyncTransactionRequest request)
        {
            return base.Channel.startSyncTransaction(request);
        }

        public scSoapApiResponseHeader startSyncTransaction(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiStartSyncTransactionRequest scSoapApiStartSyncTransactionRequest, out scSoapApiStartSyncTransactionResponse scSoapApiStartSyncTransactionResponse)
        {
            ObviZa.SynchronizationService.ObviZaService.startSyncTransactionRequest inValue = new ObviZa.SynchronizationService.ObviZaService.startSyncTransactionRequest();
            inValue.scSoapApiRequestHeader = scSoapApiRequestHeader;
            inValue.scSoapApiStartSyncTransactionRequest = scSoapApiStartSyncTransactionRequest;
            ObviZa.SynchronizationService.ObviZaService.startSyncTransactionResponse retVal = ((ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface)(this)).startSyncTransaction(inValue);
            scSoapApiStartSyncTransactionResponse = retVal.scSoapApiStartSyncTransactionResponse;
            return retVal.scSoapApiResponseHeader;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ObviZa.SynchronizationService.ObviZaService.addSyncInfoResponse ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface.addSyncInfo(ObviZa.SynchronizationService.ObviZaService.addSyncInfoRequest request)
        {
            return base.Channel.addSyncInfo(request);
        }

        public scSoapApiResponseHeader addSyncInfo(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiAddSyncInfoRequest scSoapApiAddSyncInfoRequest, out scSoapApiAddSyncInfoResponse scSoapApiAddSyncInfoResponse)
        {
            ObviZa.SynchronizationService.ObviZaService.addSyncInfoRequest inValue = new ObviZa.SynchronizationService.ObviZaService.addSyncInfoRequest();
            inValue.scSoapApiRequestHeader = scSoapApiRequestHeader;
            inValue.scSoapApiAddSyncInfoRequest = scSoapApiAddSyncInfoRequest;
            ObviZa.SynchronizationService.ObviZaService.addSyncInfoResponse retVal = ((ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface)(this)).addSyncInfo(inValue);
            scSoapApiAddSyncInfoResponse = retVal.scSoapApiAddSyncInfoResponse;
            return retVal.scSoapApiResponseHeader;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ObviZa.SynchronizationService.ObviZaService.performSyncTransactionResponse ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface.performSyncTransaction(ObviZa.SynchronizationService.ObviZaService.performSyncTransactionRequest request)
        {
            return base.Channel.performSyncTransaction(request);
        }

        public scSoapApiResponseHeader performSyncTransaction(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiPerformSyncTransactionRequest scSoapApiPerformSyncTransactionRequest, out scSoapApiPerformSyncTransactionResponse scSoapApiPerformSyncTransactionResponse)
        {
            ObviZa.SynchronizationService.ObviZaService.performSyncTransactionRequest inValue = new ObviZa.SynchronizationService.ObviZaService.performSyncTransactionRequest();
            inValue.scSoapApiRequestHeader = scSoapApiRequestHeader;
            inValue.scSoapApiPerformSyncTransactionRequest = scSoapApiPerformSyncTransactionRequest;
            ObviZa.SynchronizationService.ObviZaService.performSyncTransactionResponse retVal = ((ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface)(this)).performSyncTransaction(inValue);
            scSoapApiPerformSyncTransactionResponse = retVal.scSoapApiPerformSyncTransactionResponse;
            return retVal.scSoapApiResponseHeader;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ObviZa.SynchronizationService.ObviZaService.getSyncTransactionResultsResponse ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface.getSyncTransactionResults(ObviZa.SynchronizationService.ObviZaService.getSyncTransactionResultsRequest request)
        {
            return base.Channel.getSyncTransactionResults(request);
        }

        public scSoapApiResponseHeader getSyncTransactionResults(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiGetSyncTransactionResultsRequest scSoapApiGetSyncTransactionResultsRequest, out scSoapApiGetSyncTransactionResultsResponse scSoapApiGetSyncTransactionResultsResponse)
        {
            ObviZa.SynchronizationService.ObviZaService.getSyncTransactionResultsRequest inValue = new ObviZa.SynchronizationService.ObviZaService.getSyncTransactionResultsRequest();
            inValue.scSoapApiRequestHeader = scSoapApiRequestHeader;
            inValue.scSoapApiGetSyncTransactionResultsRequest = scSoapApiGetSyncTransactionResultsRequest;
            ObviZa.SynchronizationService.ObviZaService.getSyncTransactionResultsResponse retVal = ((ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface)(this)).getSyncTransactionResults(inValue);
            scSoapApiGetSyncTransactionResultsResponse = retVal.scSoapApiGetSyncTransactionResultsResponse;
            return retVal.scSoapApiResponseHeader;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ObviZa.SynchronizationService.ObviZaService.getSyncResponse ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface.getSync(ObviZa.SynchronizationService.ObviZaService.getSyncRequest request)
        {
            return base.Channel.getSync(request);
        }

        public scSoapApiResponseHeader getSync(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiSyncRequest scSoapApiSyncRequest, out scSoapApiSyncResponse scSoapApiSyncResponse)
        {
            ObviZa.SynchronizationService.ObviZaService.getSyncRequest inValue = new ObviZa.SynchronizationService.ObviZaService.getSyncRequest();
            inValue.scSoapApiRequestHeader = scSoapApiRequestHeader;
            inValue.scSoapApiSyncRequest = scSoapApiSyncRequest;
            ObviZa.SynchronizationService.ObviZaService.getSyncResponse retVal = ((ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface)(this)).getSync(inValue);
            scSoapApiSyncResponse = retVal.scSoapApiSyncResponse;
            return retVal.scSoapApiResponseHeader;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ObviZa.SynchronizationService.ObviZaService.getResponse ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface.get(ObviZa.SynchronizationService.ObviZaService.getRequest request)
        {
            return base.Channel.get(request);
        }

        public scSoapApiResponseHeader get(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiGetRequest scSoapApiGetRequest, out scSoapApiGetResponse scSoapApiGetResponse)
        {
            ObviZa.SynchronizationService.ObviZaService.getRequest inValue = new ObviZa.SynchronizationService.ObviZaService.getRequest();
            inValue.scSoapApiRequestHeader = scSoapApiRequestHeader;
            inValue.scSoapApiGetRequest = scSoapApiGetRequest;
            ObviZa.SynchronizationService.ObviZaService.getResponse retVal = ((ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface)(this)).get(inValue);
            scSoapApiGetResponse = retVal.scSoapApiGetResponse;
            return retVal.scSoapApiResponseHeader;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ObviZa.SynchronizationService.ObviZaService.getOperationsLogResponse ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface.getOperationsLog(ObviZa.SynchronizationService.ObviZaService.getOperationsLogRequest request)
        {
            return base.Channel.getOperationsLog(request);
        }

        public scSoapApiResponseHeader getOperationsLog(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiGetOperationsLogRequest scSoapApiGetOperationsLogRequest, out scSoapApiOperationsLogOrder[] scSoapApiGetOperationsLogResponse)
        {
            ObviZa.SynchronizationService.ObviZaService.getOperationsLogRequest inValue = new ObviZa.SynchronizationService.ObviZaService.getOperationsLogRequest();
            inValue.scSoapApiRequestHeader = scSoapApiRequestHeader;
            inValue.scSoapApiGetOperationsLogRequest = scSoapApiGetOperationsLogRequest;
            ObviZa.SynchronizationService.ObviZaService.getOperationsLogResponse retVal = ((ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface)(this)).getOperationsLog(inValue);
            scSoapApiGetOperationsLogResponse = retVal.scSoapApiGetOperationsLogResponse;
            return retVal.scSoapApiResponseHeader;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ObviZa.SynchronizationService.ObviZaService.markOperationsLogSyncedResponse ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface.markOperationsLogSynced(ObviZa.SynchronizationService.ObviZaService.markOperationsLogSyncedRequest request)
        {
            return base.Channel.markOperationsLogSynced(request);
        }

        public scSoapApiResponseHeader markOperationsLogSynced(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiOperationsLogSyncedOrder[] scSoapApiMarkOperationsLogSyncedRequest, out scSoapApiMarkOperationsLogSyncedResponse scSoapApiMarkOperationsLogSyncedResponse)
        {
            ObviZa.SynchronizationService.ObviZaService.markOperationsLogSyncedRequest inValue = new ObviZa.SynchronizationService.ObviZaService.markOperationsLogSyncedRequest();
            inValue.scSoapApiRequestHeader = scSoapApiRequestHeader;
            inValue.scSoapApiMarkOperationsLogSyncedRequest = scSoapApiMarkOperationsLogSyncedRequest;
            ObviZa.SynchronizationService.ObviZaService.markOperationsLogSyncedResponse retVal = ((ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface)(this)).markOperationsLogSynced(inValue);
            scSoapApiMarkOperationsLogSyncedResponse = retVal.scSoapApiMarkOperationsLogSyncedResponse;
            return retVal.scSoapApiResponseHeader;
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ObviZa.SynchronizationService.ObviZaService.modifyResponse ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface.modify(ObviZa.SynchronizationService.ObviZaService.modifyRequest request)
        {
            return base.Channel.modify(request);
        }

        public scSoapApiResponseHeader modify(scSoapApiRequestHeader scSoapApiRequestHeader, scSoapApiModifyRequest scSoapApiModifyRequest, out scSoapApiModifyResponse scSoapApiModifyResponse)
        {
            ObviZa.SynchronizationService.ObviZaService.modifyRequest inValue = new ObviZa.SynchronizationService.ObviZaService.modifyRequest();
            inValue.scSoapApiRequestHeader = scSoapApiRequestHeader;
            inValue.scSoapApiModifyRequest = scSoapApiModifyRequest;
            ObviZa.SynchronizationService.ObviZaService.modifyResponse retVal = ((ObviZa.SynchronizationService.ObviZaService.SoapApiServiceInterface)(this)).modify(inValue);
            scSoapApiModifyResponse = retVal.scSoapApiModifyResponse;
            return retVal.scSoapApiResponseHeader;
        }
    }
}
