using System.ComponentModel;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;

namespace EvbeDex.Web.WebServices
{
    /// <summary>
    /// SOAP client of a ProductInfo web service; set Url to the service address before calling.
    /// </summary>
    [WebServiceBinding(Name = "ProductInfoSoap", Namespace = ProductInfo.ServiceNamespace)]
    [DesignerCategory("code")]
    public class ProductInfo : SoapHttpClientProtocol
    {
        public const string ServiceNamespace = "http://www.vendor.example/stats/ProductInfo.asmx";

        /// <summary>
        /// Sends "name=value" lines about this installation and returns the service's
        /// "name=value" lines of product content.
        /// </summary>
        [SoapDocumentMethod(ServiceNamespace + "/GetProductVariables", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace,
            Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string[] GetProductVariables(string[] variables)
        {
            object[] results = Invoke("GetProductVariables", new object[] { variables });
            return (string[])results[0];
        }
    }
}
