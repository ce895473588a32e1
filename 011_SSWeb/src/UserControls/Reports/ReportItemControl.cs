/*
 * A panel that renders the literal line "testing" instead of any child controls it holds.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace SSWeb.UserControls.Reports
{
    public class ReportItemControl : System.Web.UI.WebControls.Panel, INamingContainer
    {
        protected override void RenderChildren(HtmlTextWriter writer)
        {
            writer.WriteLine("testing");
        }
    }
}
