/*
 * Code-behind that only sets the page title to the localized view-report text on each load.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace SSWeb.Client
{
    public partial class frmEmptyPreviewOuter : SSWeb.HelperClasses.CustomPage
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = SSWeb.HelperClasses.GlobalStrings.ViewReport;
        }
    }
}
