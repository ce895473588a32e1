/*
 * Lays out popup windows. On load it marks responses no-cache and registers the popup stylesheets
 * and the Notify script. In PreRender it copies the content page's title into the head. The filter
 * bar and button area show only when their placeholders have content. The content page's tip
 * markup becomes a notifier call in this window rather than rendered text.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using SSWeb.HelperClasses;
using EvbeDex.Web.HttpHandlers;
using System.Text.RegularExpressions;


namespace EvbeDex.MasterPages.V5
{
    public partial class InnerPopup : CustomMasterPage
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            this.Response.CacheControl = "no-cache";

            CommonCssHandler.RegisterCommonCssFile(this, "Common/;FontAwesome/;Mail/;HyperControls/");
            CommonCssHandler.RegisterCommonCssFile(this, "Inner/");
            CommonCssHandler.RegisterCommonCssFile(this, "Popup/");
        }

        protected override void OnLoad(EventArgs e)
        {
            JavascriptHandler.RegisterCommonJSFile(this, "Notify/");
            
            base.OnLoad(e);
        }

        public bool HidePadding = true;

        protected override void OnPreRender(EventArgs e)
        {
            var customPage = this.Page as CustomPage;
            if (customPage != null)
                this.Page.Header.Title = customPage.Title;

            litTipText.Text = ((CustomPage)this.Page).TipText;
            TipTextDiv.Visible = true; // new notifier spawn plays a fade animation thus it is needed to just always be visible and let notify handle it
            // The filter bar renders only when FPH has content.
            FilterBar.Visible = FPH.HasControls();
            Button.Visible = (BPH.HasControls() || BrPH.HasControls());
            // Sends the tip to the notifier, then empties the literal so the raw markup is not
            // rendered.
            GenerateTooltip(litTipText.Text);
            litTipText.Text = "";
            base.OnPreRender(e);
        }

        public void EnablePageMethods()
        {
            ScriptManager1.EnablePageMethods = true;
        }

        private void GenerateTooltip(string tiptext)
        {
            if (!tiptext.HasValue())
                return;
            
            try
            {
                Regex rx = new Regex(@"(?<=\bclass="")[^""]*"); // grabs the class defined in the markup 
                string type = rx.Match(tiptext).Value;
                type = type == "failure" ? "error" : type;
                // For a span with class failure around Done, this gives type error and text Done.
                // The text is escaped with JavaScriptStringEncode before going into the
                // double-quoted JS string.
                string stripedTipText = Regex.Replace(tiptext, @"<(.|\n)*?>", string.Empty);

                string inner = String.Format ("{{ elem:'div.tiptext', type: \"{0}\", text: \"{1}\" }}", type, HttpUtility.JavaScriptStringEncode(stripedTipText));
                // Only this window's notifier is used; top.notifier is not tried here.
                string hook = String.Format ("if (notifier) {{  notifier.spawn({0}); }}", inner);
                ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "NotificationHook", hook, true);
            }
            catch
            {
            }
        }
    }
}
