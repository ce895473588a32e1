/*
 * On every load, registers four shared stylesheet folders (common, inner, stats and error) for
 * this master page, plus an IE-conditional stylesheet passed the version "6".
 */
using System;
using EvbeDex.Web.HttpHandlers;

using SSWeb.HelperClasses;

namespace EvbeDex.MasterPages.V5
{
    public partial class Error : CustomMasterPage
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            CommonCssHandler.RegisterCommonCssFile(this, "Common/");
            CommonCssHandler.RegisterCommonCssFile(this, "Inner/");
            CommonCssHandler.RegisterCommonCssFile(this, "Stats/");
            CommonCssHandler.RegisterCommonCssFile(this, "Error/");
            CommonCssHandler.RegisterIEConditionalCssFile(this.Page, "BrowserOverrides/ie6", "6");
        }
    }
}
