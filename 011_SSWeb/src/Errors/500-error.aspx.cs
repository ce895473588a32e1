/*
 * Serves the error page with status 500. For requests from a loopback address it also shows the
 * last error stored in application state under "LastError" plus the upper-cased request path,
 * HTML-encoded and with newlines turned into line breaks.
 */
using System;
using System.Web;


namespace SSWeb.Errors
{
    public partial class _500_error : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            Response.StatusCode = 500;

            bool isLocal = Request.UserHostAddress == "127.0.0.1" || Request.UserHostAddress == "::1";
            var lastError = Application["LastError" + Request.Url.AbsolutePath.ToUpper()];

            if (lastError != null && !string.IsNullOrEmpty(lastError.ToString()))
            {
                if(isLocal)
                    txtException.Text = "<span class='exception'>" + HttpUtility.HtmlEncode(lastError.ToString()).Replace("\n", "<br />") + "</span>";
            }
        }
    }
}
