/*
 * Sets the response status to 404 so the custom not-found page is not served as success.
 */
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Files;


namespace SSWeb.Errors
{
    public partial class _404_error : System.Web.UI.Page
    {
        protected void Page_Load(object sender, System.EventArgs e)
        {
            Response.StatusCode = 404;
        }
    }
}
