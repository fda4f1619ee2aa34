using System.ComponentModel;
using System.Web.Services;
using System.Web.Services.Protocols;

namespace gettiExport
{
    /// <summary>
    /// SOAP client of the getti integrator service (its web-reference code was not kept): the two
    /// operations the export calls, each taking the technical code and the file's bytes and
    /// answering with a status text.
    /// </summary>
    [DesignerCategory("code")]
    [WebServiceBinding(Name = "WSIntegratorServiceSoap", Namespace = "http://tempuri.org/")]
    public class WSIntegratorService : SoapHttpClientProtocol
    {
        public WSIntegratorService(string url)
        {
            Url = url;
        }

        [SoapDocumentMethod("http://tempuri.org/sendFile", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/",
            Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string sendFile(string technicalCode, [System.Xml.Serialization.XmlElement(DataType = "base64Binary")] byte[] file)
        {
            return (string)Invoke("sendFile", new object[] { technicalCode, file })[0];
        }

        [SoapDocumentMethod("http://tempuri.org/sendControlFile", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/",
            Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string sendControlFile(string technicalCode, [System.Xml.Serialization.XmlElement(DataType = "base64Binary")] byte[] file)
        {
            return (string)Invoke("sendControlFile", new object[] { technicalCode, file })[0];
        }
    }
}
