/*
 * Acts as a SOAP client for a remote activation web method. Activate sends a string array and
 * returns the service's string reply, either directly or through the BeginActivate/EndActivate
 * pair. Every call goes through the inherited SoapHttpClientProtocol Invoke methods, which
 * serialize the array as literal, wrapped XML in the binding's namespace.
 */
namespace EvbeDex.Licensing.ActivationService {
    using System.Diagnostics;
    using System.Web.Services;
    using System.ComponentModel;
    using System.Web.Services.Protocols;
    using System;
    using System.Xml.Serialization;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="ActivationSoap", Namespace="http://billing.evbedex.com/Services/Activation.asmx/")]
    public class Activation : System.Web.Services.Protocols.SoapHttpClientProtocol {
        public Activation() {
            // The default endpoint is the local host, so callers aiming at another server must set
            // Url before the first call.
            this.Url = "http://localhost/BillingWebsite/Services/Activation.asmx";
        }

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://billing.evbedex.com/Services/Activation.asmx/Activate", RequestNamespace="http://billing.evbedex.com/Services/Activation.asmx/", ResponseNamespace="http://billing.evbedex.com/Services/Activation.asmx/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string Activate(string[] arrStr) {
            // The method name passed here must be the name of a method carrying the
            // SoapDocumentMethod attribute.
            object[] results = this.Invoke("Activate", new object[] {
                        arrStr});
            // The response wraps a single return value, so results[0] is the reply string.
            return ((string)(results[0]));
        }

        public System.IAsyncResult BeginActivate(string[] arrStr, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("Activate", new object[] {
                        arrStr}, callback, asyncState);
        }

        /// <summary>
        /// Pass the IAsyncResult returned by BeginActivate; EndInvoke waits for the reply if it has
        /// not arrived yet and rethrows any fault.
        /// </summary>
        public string EndActivate(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
    }
}
