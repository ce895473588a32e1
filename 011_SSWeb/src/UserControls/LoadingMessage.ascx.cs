/*
 * On each load, points the loader image at the current theme's folder under the skin path. For
 * example, theme "Blue" gives the skin path plus "Blue/images/misc/loader.gif".
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Web;
using EvbeDex.Web.Controls;

namespace SSWeb.UserControls
{
    public class LoadingMessage : UserControl
    {
        protected GlobalizedLabel GlobalizedLabel1;
        protected Image Image1;

        protected void Page_Load(object sender, EventArgs e)
        {
            Image1.ImageUrl = WebPath.VirtualSkinPath + Page.Theme + "/images/misc/loader.gif";
        }
    }
}
