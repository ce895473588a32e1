/*
 * A JSON formatter that also accepts the text/html media type, so requests whose Accept header
 * asks for HTML, as browser address-bar requests usually do, get JSON back.
 */
using System.Diagnostics;
using System.Net.Http.Formatting;
using System.Net.Http.Headers;
using Newtonsoft.Json;


namespace SSWeb.Controllers.Startup
{
    public class BrowserJsonFormatter : JsonMediaTypeFormatter
    {
        public BrowserJsonFormatter()
        {
            SupportedMediaTypes.Add(new MediaTypeHeaderValue("text/html"));
        }


        /// <summary>
        /// Because of the Conditional attribute, calls to this method are compiled only in DEBUG
        /// builds.
        /// </summary>
        [Conditional("DEBUG")]
        void SetPrettyPrint()
        {
            SerializerSettings.Formatting = Formatting.Indented;
        }


        /// <summary>
        /// Replaces the content type with application/json after the base sets headers, so a
        /// text/html match still yields a body labeled as JSON.
        /// </summary>
        public override void SetDefaultContentHeaders(System.Type type, HttpContentHeaders headers, MediaTypeHeaderValue mediaType)
        {
            base.SetDefaultContentHeaders(type, headers, mediaType);
            headers.ContentType = new MediaTypeHeaderValue("application/json");
        }
    }
}
