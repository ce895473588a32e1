namespace EvbeDex.MasterPages.V5
{
    public partial class Root
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;
        protected global::EvbeDex.Web.Controls.FavIconControl FavIcon1;
        protected global::System.Web.UI.HtmlControls.HtmlForm form;
        protected global::System.Web.UI.ScriptManager ScriptManager1;
        protected global::EvbeDex.Web.Controls.JavascriptIncludeControl Scripts1;
        protected global::EvbeDex.Web.Controls.JavascriptIncludeControl CommonScripts1;
        protected global::System.Web.UI.WebControls.ContentPlaceHolder KeepAlivePH;
        protected global::System.Web.UI.UpdatePanel UpdatePanel1;
        protected global::System.Web.UI.HtmlControls.HtmlGenericControl Div1;
        protected global::EvbeDex.Web.Controls.ProductNameAndVersion PNAV;
        protected global::EvbeDex.Web.Controls.HeaderActions HA;
        protected global::EvbeDex.HyperControls.HyperSplitter Split;
        protected global::EvbeDex.HyperControls.HyperPane SB;
        protected global::EvbeDex.Web.Controls.HeaderNavigatorSidebar HeaderNav;
        protected global::EvbeDex.HyperControls.HyperPane LP;
        protected global::System.Web.UI.WebControls.HiddenField SessionKey;
        protected global::EvbeDex.HyperControls.HyperSplitBar SplitBar;
        protected global::EvbeDex.HyperControls.HyperPane Frame;
        protected global::System.Web.UI.HtmlControls.HtmlGenericControl ContentFrame;
        protected global::System.Web.UI.WebControls.ContentPlaceHolder PH;
        protected global::System.Web.UI.WebControls.HiddenField PageTitle;
        protected global::System.Web.UI.WebControls.HiddenField PanelLoadedState;
        protected global::EvbeDex.Web.WebControls.MenuBar menuGlobal;
        protected global::SSWeb.UserControls.DragDrop DragDropControl1;
        protected global::SSWeb.UserControls.DeleteConfirmation DC1;
        protected global::System.Web.UI.WebControls.ContentPlaceHolder Scripts;
    }
}
