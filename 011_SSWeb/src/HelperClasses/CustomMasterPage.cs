using System;
using System.Globalization;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using EvbeDex.Common.Utilities;
using EvbeDex.Common;
using EvbeDex.Web;
using EvbeDex.Web.Controls;

namespace SSWeb.HelperClasses
{

    public class CustomMasterPage : MasterPage
    {
        #region Properties

        public string PageID => (Page as CustomPage)?.GetPageID();

        public string DefaultSection => NavigationSection.GetDefaultSection().SectionName;

        public string TextDirection => CultureInfo.CurrentUICulture.TextInfo.IsRightToLeft ? "rtl" : "ltr";

        public string TextDirectionClass => CultureInfo.CurrentUICulture.TextInfo.IsRightToLeft ? " rtl" : " ltr";

        /// <summary>
        /// The help ID is passed through XSSHelper.SanitizeForScript, because it is placed into
        /// script on the master page.
        /// </summary>
        public string ExtraHelpID => XSSHelper.SanitizeForScript((Page as CustomPage)?.ExtraHelpId);

        public string Copyright => ResourceManager.CopyrightHtml;

        #endregion Properties

        #region Overriden Methods

        protected override void Render(HtmlTextWriter writer)
        {
            writer.Write(
                $"<!-- Copyright(c) 2003-{DateTime.Now.Year} Example Vendor Inc.  All Rights Reserved. http://www.vendor.example/ -->\r\n");

            // The loop walks the header controls backwards so that RemoveAt(i) does not shift the
            // controls still to be visited.
            for (int i = Page.Header.Controls.Count - 1; i >= 0; i--)
            {
                var objHtmlLink = Page.Header.Controls[i] as HtmlLink;
                if (objHtmlLink != null)
                {
                    string href = objHtmlLink.Href;
                    // Theme stylesheets under controls/ are dropped, but those under
                    // controls/editor/ and controls/spell/ are kept. For example, a link to
                    // .../controls/grid.css is removed, while one to .../controls/editor/x.css
                    // stays.
                    if (href.ContainsInvariant(
                            $"/{WebPath.ThemeFolderName}/{Page.Theme}/controls/") &&
                        !href.ContainsInvariant(
                            $"/{WebPath.ThemeFolderName}/{Page.Theme}/controls/editor/") &&
                        !href.ContainsInvariant(
                            $"/{WebPath.ThemeFolderName}/{Page.Theme}/controls/spell/"))
                    {
                        Page.Header.Controls.RemoveAt(i);
                    }
                }
            }

            base.Render(writer);
        }

        #endregion Overriden Methods
    }
}
