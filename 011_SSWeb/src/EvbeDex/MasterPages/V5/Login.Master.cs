/*
 * Lays out the login screen. On load it registers stylesheets and the Notify script, and adds a
 * script that sends the top-level window to Login.aspx whenever it shows another page, keeping
 * noredir=true. In PreRender it hides the JavaScript warning on the client and fills the cookie
 * disclaimer. It also builds a footer of product link, version and optional keyword and company
 * links, and passes any tip text to the client notifier.
 */
using System;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Files;
using EvbeDex.Web.HttpHandlers;


namespace EvbeDex.MasterPages.V5
{
    public partial class Login : CustomMasterPage
    {        
        /// <summary>
        /// Takes the class attribute of the tip markup as notifier type, mapping failure to error,
        /// strips all tags and JS-encodes the text. For a paragraph with class success around Hi,
        /// this gives type success and text Hi. Uses top.notifier when present, and any exception
        /// is swallowed.
        /// </summary>
        private void GenerateTooltip(string tiptext)
        {
            if (tiptext.HasValue())
            {
                try
                {
                    Regex rx = new Regex(@"(?<=\bclass="")[^""]*"); // grabs the class defined in the markup 
                    string type = rx.Match(tiptext).Value;
                    type = type == "failure" ? "error" : type;
                    string stripedTipText = Regex.Replace(tiptext, @"<(.|\n)*?>", string.Empty);

                    string inner = String.Format ("{{ elem:'div.tiptext', type: \"{0}\", text: \"{1}\" }}", type, HttpUtility.JavaScriptStringEncode(stripedTipText));
                    string hook = String.Format ("if (top.notifier) {{ top.notifier.spawn({0}); }} else {{ notifier.spawn({0}); }}", inner);
                    ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "NotificationHook", hook, true);
                }
                catch
                {
                }
            }
        }
        protected override void OnPreRender(EventArgs e)
        {
            #region TipText Handling
            litTipText.Text = ((CustomPage)this.Page).TipText;
            // Visibility follows whether any tip text exists.
            TipTextDiv.Visible = litTipText.Text.HasValue();
            #endregion
            // This hide runs only when script runs, so the warning stays visible in browsers
            // without JavaScript.
            ScriptManager.RegisterStartupScript(Page, Page.GetType(), "hideJsWarning", "$('.js-warning').hide();", true);
            // ensure that the cookie disclaimer takes
            litCookieDisclaimer.Text = GlobalStrings.CookieDisclaimer;
            DynamicLinks.Text = string.Format(" <a href='{0}' target='_blank'>{1}</a>{2}",
                                              ConfigFileLoader.ContentProductUrl,
                                              CustomPage.ShortApplicationFriendlyName + " " + System.Reflection.Assembly.GetExecutingAssembly().GetName(false).Version.ToString(2),
                                              GetPipedContentLinks());

            GenerateTooltip(litTipText.Text);
            litTipText.Text = "";
            
            base.OnPreRender(e);
        }
        protected override void OnLoad(EventArgs e)
        {
            CommonCssHandler.RegisterCommonCssFile(this, "Common/;FontAwesome/;Stats/;HyperControls/");
            JavascriptHandler.RegisterCommonJSFile(this, "Notify/");

            // Only the exact value true is forwarded; any other value drops the parameter.
            string noredir = Request.QueryString["noredir"] == "true" ? "?noredir=true" : "";
            // In the browser, if the top window's URL lacks Login.aspx, for instance when this
            // page loaded inside a frame, the whole window navigates to the login page.
            ScriptManager.RegisterStartupScript(this, Page.GetType(), "redirectLogin", "if (top.location.href.indexOf(\"Login.aspx\") == -1) {top.location.href = \"Login.aspx" + noredir + "\";}", true);
            base.OnLoad(e);
        }
        public string GetPipedContentLinks()
        {
            StringBuilder ret = new StringBuilder();

            // Each link is added only when both its URL and its text are non-empty. #lang# becomes
            // the current culture name, such as en-US, and #version# becomes
            // ProductVersion.ToString(3).
            if (!string.IsNullOrEmpty(ConfigFileLoader.ContentKeywordUrl) && !string.IsNullOrEmpty(ConfigFileLoader.ContentKeywordText))
            {
                ret.AppendFormat(" | <a href='{0}' target='_blank'>{1}</a>",
                    ConfigFileLoader.ContentKeywordUrl.Replace("#lang#", System.Threading.Thread.CurrentThread.CurrentCulture.ToString()).Replace("#version#", EvbeDex.Web.Controls.ProductNameAndVersion.ProductVersion.ToString(3)),
                    ConfigFileLoader.ContentKeywordText);
            }

            if (!string.IsNullOrEmpty(ConfigFileLoader.ContentCompanyText) && !string.IsNullOrEmpty(ConfigFileLoader.ContentCompanyUrl))
            {
                ret.AppendFormat(" | &copy; {2} <a href='{0}' target='_blank'>{1}</a>",
                    ConfigFileLoader.ContentCompanyUrl.Replace("#lang#", System.Threading.Thread.CurrentThread.CurrentCulture.ToString()).Replace("#version#", EvbeDex.Web.Controls.ProductNameAndVersion.ProductVersion.ToString(3)),
                    ConfigFileLoader.ContentCompanyText,
                    Math.Max(2010, DateTime.Now.Year));
            }

            return ret.ToString();
        }
    }
}
