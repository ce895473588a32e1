using System;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;

namespace SSWeb.Admin
{
    /// <summary>
    /// Form for displaying a blank screen in the property pane
    /// </summary>
    public class frmEmptyPreviewOuter : CustomPage
    {
        protected ButtonBarIcon btnPlaceholder;
        protected GlobalizedLabel GlobalizedLabel1;

        /// <summary>
        /// Shows only a title; the page has no other behavior.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.Sites;
        }
    }
}
