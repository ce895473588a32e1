using System;
using System.Web;
using System.Web.UI;

using EvbeDex.Common;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Shows the product name and version that the application publishes at start-up through
    /// ProductNameResourceID and ProductVersion.
    /// </summary>
    [ToolboxData("<{0}:ProductNameAndVersion runat=server />")]
    public class ProductNameAndVersion : Control
    {
        public static string ProductNameResourceID = string.Empty;

        public static Version ProductVersion = new Version(0, 0, 0, 0);

        /// <summary>
        /// Number of version fields shown, 1 to 4.
        /// </summary>
        public int VersionFieldCount
        {
            get { return ViewState["VersionFieldCount"] == null ? 3 : (int)ViewState["VersionFieldCount"]; }
            set { ViewState["VersionFieldCount"] = value; }
        }

        /// <summary>
        /// Returns "name version", e.g. "Product 6.1.2" for three version fields; as HTML the two
        /// parts are encoded and wrapped in spans, and without the name only the version is given.
        /// </summary>
        public static string GetRenderedString(int versionFieldCount, bool renderAsHtml, bool includeProductName)
        {
            string version = ProductVersion.ToString(Math.Max(1, Math.Min(versionFieldCount, 4)));
            string name = includeProductName && !string.IsNullOrEmpty(ProductNameResourceID) ? ResourceManager.GetGlobalResourceString(ProductNameResourceID) : string.Empty;
            if (!renderAsHtml)
                return name.Length > 0 ? name + " " + version : version;
            string html = "<span class=\"Version\">" + HttpUtility.HtmlEncode(version) + "</span>";
            return name.Length > 0 ? "<span class=\"ProductName\">" + HttpUtility.HtmlEncode(name) + "</span> " + html : html;
        }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.Write(GetRenderedString(VersionFieldCount, true, true));
        }
    }
}
