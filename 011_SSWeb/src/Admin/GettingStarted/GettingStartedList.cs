/*
 * Table control whose rendered list carries the CheckboxList CSS class.
 */
namespace SSWeb.Admin.GettingStarted
{
    public class GettingStartedList : System.Web.UI.WebControls.Table
    {
        public GettingStartedList()
        {
            this.CssClass = "CheckboxList";
        }
    }
}
