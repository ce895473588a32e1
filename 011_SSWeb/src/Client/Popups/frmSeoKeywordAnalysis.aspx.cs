/*
 * Holds a row for the SEO keyword grid, which carries just one settable string property with the
 * keyword text.
 */
using System.Web.UI;
using System.Web.UI.WebControls;
using Telerik.Web.UI;
using Telerik.Web.UI.GridExcelBuilder;
using RalveLia.Config;
using EvbeDex.Web.HttpHandlers;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.Seo;
using SSWeb.HelperClasses.Utility;

namespace SSWeb.Client.Popups
{
    public class keywordGridItem
    {
        public string Keyword { get; set; }
    }
}
