/*
 * Holds a row for the SEO competitor grid: a competitor name and its site URL, as two settable
 * string properties.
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
    public class competitorGridItem
    {
        public string Competitor { get; set; }

        public string SiteUrl { get; set; }
    }
}
