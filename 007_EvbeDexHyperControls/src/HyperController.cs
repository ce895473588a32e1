using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// Page-wide helpers of the HyperControls
    /// </summary>
    public static class HyperController
    {
        /// <summary>
        /// Links the style sheet embedded as EvbeDex.HyperControls.{name}.css into the page head,
        /// once per page.
        /// </summary>
        public static void RegisterCSSFile(Page page, string name)
        {
            string key = "HyperControlsCss_" + name;
            if (page.Items.Contains(key))
                return;
            page.Items[key] = true;
            string url = page.ClientScript.GetWebResourceUrl(typeof(HyperController), "EvbeDex.HyperControls." + name + ".css");
            if (page.Header != null)
            {
                HtmlLink link = new HtmlLink();
                link.Href = url;
                link.Attributes["rel"] = "stylesheet";
                link.Attributes["type"] = "text/css";
                page.Header.Controls.Add(link);
            }
            else
                page.ClientScript.RegisterClientScriptBlock(typeof(HyperController), key, "<link rel=\"stylesheet\" type=\"text/css\" href=\"" + url + "\" />", false);
        }
    }
}
