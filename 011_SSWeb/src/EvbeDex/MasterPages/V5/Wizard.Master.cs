using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text.RegularExpressions;
using SSWeb.HelperClasses;
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using EvbeDex.Web.HttpHandlers;

namespace EvbeDex.MasterPages.V5
{
    /// <summary>A root wizard master page that has the ability to show popup hints in this case.</summary>
    public partial class Wizard : CustomMasterPage
    {
        /// <summary>Pops up the top right notification message</summary>
        /// <param name="tiptext">The text</param>
        private void GenerateTooltip(string tiptext)
        {
            if (!tiptext.HasValue())
                return;

            try
            {
                var regex = new Regex("(?<=\\bclass=\")[^\"]*");
                var type = regex.Match(tiptext).Value;
                var plainText = Regex.Replace(tiptext, "<(.|\n)*?>", string.Empty); //strip out html

                var notifyLiteral = string.Format("{{ elem:'div.tiptext', type: \"{0}\", text: \"{1}\" }}", HttpUtility.JavaScriptStringEncode(type == "failure" ? "error" : type), HttpUtility.JavaScriptStringEncode(plainText));
                var script = string.Format("if (top.notifier) {{ top.notifier.spawn({0}); }} else {{ notifier.spawn({0}); }}", notifyLiteral);

                ScriptManager.RegisterStartupScript(Page, GetType(), "NotificationHook", script, true);
            }
            catch
            {
                //No message for you early user-wizard-usage
            }
        }

        /// <summary>Handles loading</summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">An argument for the event.</param>
        protected void Page_Load(object sender, EventArgs e)
        {
            CommonCssHandler.RegisterCommonCssFile(this, "Common/;FontAwesome/;HyperControls/");
            CommonCssHandler.RegisterCommonCssFile(this, "Inner/");
            CommonCssHandler.RegisterCommonCssFile(this, "Wizard/");
            CommonCssHandler.RegisterIEConditionalCssFile(Page, "BrowserOverrides/ie6", "6");
            JavascriptHandler.RegisterCommonJSFile(this, "Notify/");
        }

        protected override void OnPreRender(EventArgs e)
        {
            litTipText.Text = ((CustomPage)Page).TipText;
            TipTextDiv.Visible = litTipText.Text.HasValue();
            base.OnPreRender(e);
            //Bind notifier
            GenerateTooltip(litTipText.Text);
            litTipText.Text = "";
        }
    }
}
