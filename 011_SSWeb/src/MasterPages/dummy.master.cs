/*
 * Master page code-behind exposing twelve content placeholders; loading does nothing.
 */
using System;

namespace SSWeb.MasterPages
{
    public partial class Dummy : System.Web.UI.MasterPage
    {
        protected void Page_Load(object sender, EventArgs e)
        {

        }
    }
}
