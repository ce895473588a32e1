using System.Web.UI;
using Telerik.WebControls;

using EvbeDex.Web.HttpHandlers;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Common setup of the Telerik controls: they are styled by the skin's common Telerik style
    /// sheet.
    /// </summary>
    public static class RadHelper
    {
        public static void Setup(RadMenu menu, Page page)
        {
            CommonCssHandler.RegisterCommonCssFile(page, "Telerik");
            if (menu.CssClass.Length == 0)
                menu.CssClass = "RadMenu";
        }
    }
}
