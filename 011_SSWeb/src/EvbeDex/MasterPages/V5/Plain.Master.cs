/*
 * Minimal layout. On load, after base processing, it registers only the common stylesheet and
 * marks the response no-cache. ApplyScrollable always returns the string true.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using EvbeDex.Web.HttpHandlers;
using EvbeDex.Web.Controls;

using SSWeb.HelperClasses;

namespace EvbeDex.MasterPages.V5
{
    public partial class Plain : CustomMasterPage
    {
        public string ApplyScrollable
        {
            get { return "true";}
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            
            CommonCssHandler.RegisterCommonCssFile(this, "Common/");
            // The no-cache Cache-Control header makes browsers revalidate before reusing this
            // response.
            this.Response.CacheControl = "no-cache";
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
        }
    }
}
