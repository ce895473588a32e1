/*
 * Client proxy for a remote SOAP activation service, built on SoapHttpClientProtocol with
 * document/literal wrapped calls. Each operation has a blocking call plus a Begin/End pair for
 * asynchronous use. The IAsyncResult from a Begin call must be passed to the matching End call to
 * obtain the result. The blocking and End methods each return the first element of the response
 * array cast to string.
 */
namespace SSWeb.com.evbedex.activation {
    using System.Diagnostics;
    using System.Web.Services;
    using System.ComponentModel;
    using System.Web.Services.Protocols;
    using System;
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="ActivationSoap", Namespace="http://billing.vendor.example/Services/Activation.asmx/")]
    public class Activation : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        /// <remarks/>
        public Activation() {
            // Every call goes to this address unless Url is changed after construction.
            this.Url = "https://www.vendor.example/Billing/Services/Activation.asmx";
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://billing.vendor.example/Services/Activation.asmx/Echo", RequestNamespace="http://billing.vendor.example/Services/Activation.asmx/", ResponseNamespace="http://billing.vendor.example/Services/Activation.asmx/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string Echo(string s) {
            // Invoke sends the arguments in the listed order and returns the response values; a
            // SOAP fault surfaces as an exception rather than as a result.
            object[] results = this.Invoke("Echo", new object[] {
                        s});
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginEcho(string s, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("Echo", new object[] {
                        s}, callback, asyncState);
        }
        
        /// <remarks/>
        public string EndEcho(System.IAsyncResult asyncResult) {
            // EndInvoke blocks until the call started by BeginEcho completes and rethrows any
            // error that call raised.
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://billing.vendor.example/Services/Activation.asmx/Activate", RequestNamespace="http://billing.vendor.example/Services/Activation.asmx/", ResponseNamespace="http://billing.vendor.example/Services/Activation.asmx/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string Activate(string[] arrStr) {
            // The whole string array travels as a single argument, and the service's reply comes
            // back as one string.
            object[] results = this.Invoke("Activate", new object[] {
                        arrStr});
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginActivate(string[] arrStr, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("Activate", new object[] {
                        arrStr}, callback, asyncState);
        }
        
        /// <remarks/>
        public string EndActivate(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
    }
}
