/*
 * Frames preview panes. Content pages fill PreHTML and HeaderItems, and in PreRender
 * GenerateHeaders combines them, plus a full-view link on non-popup requests, into one literal
 * inside the Header element. PreRender shows the button row only when a button placeholder has
 * content. It shows the page title only on non-popup requests with NotAPreview set, and it takes
 * share-info visibility from the CustomPage content page. Loading marks the response no-cache and
 * registers the shared stylesheets.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Web.UI;
using SSWeb.HelperClasses;
using EvbeDex.Web.HttpHandlers;

using EvbeDex.Common.Utilities;
using System.Web.UI.HtmlControls;

namespace EvbeDex.MasterPages.V5
{
    public partial class InnerPreview : CustomMasterPage
    {
        public class HeaderItem
        {
            public HeaderItem(string text, string cssClass = "", bool encode = true)
            {
                Text = encode ? XSSHelper.SanitizeForHtml(text) : text;
                CssClass = cssClass;
            }

            /// <summary>
            /// Joins the child texts that pass HasValueTrimmed as spans, with their classes where
            /// set, separated by joinWith. Child texts are not encoded again.
            /// </summary>
            public HeaderItem(IEnumerable<HeaderItem> items, string cssClass = "", string joinWith = " &ndash; ")
            {
                var strings = items.Where(i => i.Text.HasValueTrimmed()).Select(i => i.CssClass.HasValueTrimmed() ? $"<span class='{i.CssClass}'>{i.Text}</span>" : $"<span>{i.Text}</span>");
                Text = string.Join(joinWith, strings);
                CssClass = cssClass;
            }

            public string CssClass { get; set; }

            public string Text { get; set; }

            /// <summary>
            /// Produces a div carrying the class attribute, or a bare div when CssClass is null or
            /// whitespace.
            /// </summary>
            public override string ToString()
            {
                if (!string.IsNullOrWhiteSpace(CssClass))
                    return string.Format("<div class='{0}'>{1}</div>", CssClass, Text);

                return string.Format("<div>{0}</div>", Text);
            }
        }

        public List<HeaderItem> HeaderItems = new List<HeaderItem>();

        public Dictionary<string, string> HeaderLabels = new Dictionary<string, string>();

        public Dictionary<string, string> FullHeaderLabels = new Dictionary<string, string>();

        public Dictionary<string, string> AltHeaderLabels = new Dictionary<string, string>();
        public Dictionary<string, string> LabeledText = new Dictionary<string, string>();
        public string PreHTML = String.Empty;
        public string PrimaryText = String.Empty;
        public List<string> SecondaryText = new List<string>();
        

        /// <summary>
        /// Defaults to false, so the page title stays hidden unless a content page sets this before
        /// PreRender.
        /// </summary>
        public bool NotAPreview = false;
        public bool ShowGap = false;

        #region Overridden ASP.Net Handling
        protected override void OnLoad(EventArgs e)
        {
            this.Response.CacheControl = "no-cache";
            base.OnLoad(e);
            CommonCssHandler.RegisterCommonCssFile(this, "Common/;FontAwesome/;HyperControls/;Stats/");
            CommonCssHandler.RegisterCommonCssFile(this, "Inner/");
            CommonCssHandler.RegisterIEConditionalCssFile(this.Page, "BrowserOverrides/ie6", "6");
        }
        #endregion

        #region Title Handling

        private void GenerateHeaders()
        {
            // The full-view link is offered only outside popup requests.
            string fullPreviewLink = (this.Request.QueryString["popup"] == null) ? 
                "<a href='javascript:ExpandWindow();' class='full-view' title='View in a new window'><span class='icon icon-full-view'></span></a>" : 
                "";

            StringBuilder headerContent = new StringBuilder();
            headerContent.Append(PreHTML);

            if (HeaderItems.Count > 0)
            {
                headerContent.Append("<div class='header-items'>");
                // StringBuilder.Append(object) calls HeaderItem.ToString, so each item adds its
                // own div.
                foreach (var headerItem in HeaderItems)
                    headerContent.Append(headerItem);
                headerContent.Append("</div>");
            }

            headerContent.Append(fullPreviewLink);

            // The header is hidden only when nothing was appended. For example, a popup request
            // with empty PreHTML and no items gives length 0. Without popup, the link alone keeps
            // the header visible.
            if (headerContent.Length > 0)
                Header.Controls.Add(new LiteralControl(headerContent.ToString()));
            else
                Header.Visible = false;
        }

        #endregion

        #region Overridden ASP.Net Handling
        protected override void OnPreRender(EventArgs e)
        {
            var page = (CustomPage)this.Page;

            ButtonRow.Visible = BrPH.HasControls() || BPH.HasControls();
            PageTitle.Visible = (this.Request.QueryString["popup"] == null && NotAPreview);
            GenerateHeaders();

            ShareInfo.Visible = page.ShowShareInfo;
            base.OnPreRender(e);
        }

        #endregion
    }
}
