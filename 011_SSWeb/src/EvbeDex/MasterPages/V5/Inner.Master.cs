/*
 * Lays out inner content pages. On load it registers shared stylesheets and the Notify script, and
 * it can hide the header panel. In PreRender it reads TipText, ShowSearchRow and ShowShareInfo
 * from the CustomPage content page to decide which tip, button, search and share areas show. Tip
 * markup becomes a client notifier call instead of rendered text. On first non-popup requests, a
 * script reports the current path and query to the parent window. Content pages call the public
 * methods before rendering to switch on the filter bar, page methods or the grid service.
 */
using System.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using SSWeb.HelperClasses;
using EvbeDex.Web.HttpHandlers;

using System.Text.RegularExpressions;
using EvbeDex.Common.Utilities;

namespace EvbeDex.MasterPages.V5
{
    public partial class Inner : CustomMasterPage
    {
        /// <summary>
        /// One header line: HTML text plus an optional CSS class, which ToString wraps in a div.
        /// </summary>
        public class HeaderItem
        {
            /// <summary>
            /// Text is HTML-encoded through XSSHelper unless encode is false; then the caller must
            /// pass markup that is already fit to emit.
            /// </summary>
            public HeaderItem(string text, string cssClass = "", bool encode = true)
            {
                Text = encode ? XSSHelper.SanitizeForHtml(text) : text;
                CssClass = cssClass;
            }

            /// <summary>
            /// Items whose Text fails HasValueTrimmed are dropped. Each remaining item becomes a
            /// span, carrying its class when its CssClass passes HasValueTrimmed, and the spans are
            /// joined with joinWith. Child texts are used as stored and are not encoded again.
            /// </summary>
            public HeaderItem(IEnumerable<HeaderItem> items, string cssClass = "", string joinWith = " &ndash; ")
            {
                var strings = items.Where(i => i.Text.HasValueTrimmed()).Select(i => i.CssClass.HasValueTrimmed() ? $"<span class='{i.CssClass}'>{i.Text}</span>" : $"<span>{i.Text}</span>");
                Text = string.Join(joinWith, strings);
                CssClass = cssClass;
            }

            public string CssClass { get; set; }

            public string Text { get; set; }

            public override string ToString()
            {
                if (string.IsNullOrWhiteSpace(CssClass))
                    return string.Format("<div>{0}</div>", Text);

                return string.Format("<div class='{1}'>{0}</div>", Text, CssClass);
            }
        }

        /// <summary>
        /// Gives client script the rendered id of the tip container.
        /// </summary>
        public string TipTextDivClientID
        {
            get { return TipTextDiv.ClientID; }
        }

        public List<HeaderItem> HeaderItems = new List<HeaderItem>();

        public Dictionary<string, string> LabeledText = new Dictionary<string, string>();

        public string PreHTML = String.Empty;

        public string PrimaryText = String.Empty;

        public List<string> SecondaryText = new List<string>();

        /// <summary>
        /// Write-only: true hides the header panel, and false shows it.
        /// </summary>
        public bool HideTitleBar
        {
            set { HeaderPanel.Visible = !value; }
        }

        public bool ForceHideHeaderPanel { get; set; }

        public string TipTextCssClass = "";

        public void SetSecondaryTitle(string text)
        {
            CustomPageTitle1.SecondaryTitle = text;
        }

        protected override void OnLoad(EventArgs e)
        {
            CommonCssHandler.RegisterCommonCssFile(this, "Common/;FontAwesome/;HyperControls/;Stats/");
            CommonCssHandler.RegisterCommonCssFile(this, "Inner/");
            CommonCssHandler.RegisterIEConditionalCssFile(this.Page, "BrowserOverrides/ie6", "6");
            JavascriptHandler.RegisterCommonJSFile(this, "Notify/");

            // Checked only on the first request, so ForceHideHeaderPanel must be set before this
            // method runs. This block leaves HeaderPanel alone on postbacks.
            if (!this.IsPostBack)
                if (System.Web.HttpContext.Current.Request.QueryString["popup"] != null || ForceHideHeaderPanel == true)
                    HeaderPanel.Visible = false;

            base.OnLoad(e);
        }

        #region Generate Headers

        private void GenerateHeaders()
        {
        }

        #endregion

        protected override void OnPreRender(EventArgs e)
        {
            // This only sets CSS display. The Visible assignment further down decides whether
            // SearchRow renders at all, so this style matters only when SPH has controls.
            SearchRow.Style["display"] = ((CustomPage)this.Page).ShowSearchRow ? "" : "none";

            GenerateHeaders();

            // The resize call is registered only for partial updates, where the browser keeps the
            // page and only panels are refreshed.
            if (ScriptManager1.IsInAsyncPostBack)
            {
                ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "Resize", "if (document.ResizeEvent) document.ResizeEvent();\r\n", true);
            }

            litTipText.Text = ((CustomPage)this.Page).TipText;
            TipTextDiv.Visible = litTipText.Text.HasValue();
            TipTextDiv.Visible = true; // new notifier spawn plays a fade animation thus it is needed to just always be visible and let notify handle it
            // The button row renders only when at least one of the two button placeholders has
            // content.
            ButtonRow.Visible = (BPH.HasControls() || BrPH.HasControls());
            ShareInfo.Visible = ((CustomPage)this.Page).ShowShareInfo;
            SearchRow.Visible = SPH.HasControls();
            
            // The parent.UpdateCurrentPage guard turns the call into a no-op when the parent
            // window has no such function.
            if (!IsPostBack)
            {
            if (System.Web.HttpContext.Current.Request.QueryString["popup"] == null)
            {
                // have parent element set the sidebar switch
                    string js = String.Format(@"$(function() {{ if (parent.UpdateCurrentPage) parent.UpdateCurrentPage('{0}?{1}'); }});" + "\r\n", XSSHelper.SanitizeForScript(this.Request.Path), XSSHelper.SanitizeForScript(this.Request.QueryString.ToString()));
                this.Page.ClientScript.RegisterStartupScript(GetType(), "UpdateCurrentPage", js, true);
            }
            }

            // The tip is handed to the client notifier, and the literal is then emptied so the raw
            // tip HTML is not rendered inside TipTextDiv.
            GenerateTooltip(litTipText.Text);
            litTipText.Text = "";

            base.OnPreRender(e);
        }

        private void GenerateTooltip(string tiptext)
        {
            if (tiptext.HasValue())
            {
                try
                {
                    // For a span with class failure around the word Saved, the regex yields
                    // failure, which becomes notifier type error, and tag stripping leaves Saved.
                    // Any exception is swallowed, so the page still renders, just without a
                    // notification.
                    Regex rx = new Regex(@"(?<=\bclass="")[^""]*"); // grabs the class defined in the markup 
                    string type = rx.Match(tiptext).Value;
                    type = type == "failure" ? "error" : type;
                    string stripedTipText = Regex.Replace(tiptext, @"<(.|\n)*?>", string.Empty);

                    // The stripped text goes inside a double-quoted JS string, escaped for
                    // script first.
                    string inner = String.Format ("{{ elem:'div.tiptext', type: \"{0}\", text: \"{1}\" }}", XSSHelper.SanitizeForScript(type), XSSHelper.SanitizeForScript(stripedTipText));
                    // Prefers the notifier of the top window, so a page inside a frame reports
                    // through the outer page; otherwise it falls back to this window's notifier.
                    string hook = String.Format ("if (top.notifier) {{ top.notifier.spawn({0}); }} else {{ notifier.spawn({0}); }}", inner);
                    // With a fixed type and key, at most one notification script is registered per
                    // response.
                    ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "NotificationHook", hook, true);
                }
                catch
                {
                }
            }
        }

        public void ShowFilterBar()
        {
            FilterBar.Visible = true;
        }

        /// <summary>
        /// Must run before ScriptManager1 renders, or the PageMethods client proxy is not emitted.
        /// </summary>
        public void EnablePageMethods()
        {
            ScriptManager1.EnablePageMethods = true;
        }
        
        /// <summary>
        /// Adds a reference so ScriptManager1 emits a client proxy for the local grid web service.
        /// </summary>
        public void RegisterSuperHyperGridService()
        {
            var service = new ServiceReference();
            service.Path = "~/Services/svcLocalGrid.asmx";
            ScriptManager1.Services.Add(service);        
        }
    }
}
