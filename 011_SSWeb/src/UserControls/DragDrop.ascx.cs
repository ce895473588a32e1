/*
 * Declares a user control whose page load handler does nothing.
 */
using System;
using System.Web.UI;

namespace SSWeb.UserControls
{
    public class DragDrop : UserControl
    {
        protected void Page_Load(object sender, EventArgs e)
        {
        }
    }
}
