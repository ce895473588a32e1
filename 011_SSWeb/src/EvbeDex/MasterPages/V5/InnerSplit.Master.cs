/*
 * Lays out a split view. Its own code only adds a secondary-title setter and a NoPreview value;
 * loading and prerendering pass straight to the base class.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using SSWeb.HelperClasses;
using EvbeDex.Web.HttpHandlers;


namespace EvbeDex.MasterPages.V5
{
    public partial class InnerSplit : CustomMasterPage
    {
        /// <summary>
        /// Always the string false, not a bool.
        /// </summary>
        public string NoPreview
        {
            get { return "false"; }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
        }

        public void SetSecondaryTitle(string text)
        {
            CustomPageTitle1.SecondaryTitle = text;
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
        }
    }
}
