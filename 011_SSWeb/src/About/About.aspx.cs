using System;

namespace SSWeb.About
{
    /// <summary>
    /// Summary description for About.
    /// </summary>
    public class About : SSWeb.HelperClasses.CustomPage
    {
        protected System.Web.UI.WebControls.Literal ProductName;
        protected System.Web.UI.WebControls.Literal ProductVersion;
        protected EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel1;
        protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel3;
        protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel2;
        protected System.Web.UI.HtmlControls.HtmlAnchor STLink;

        public About()
        {
            SkinPart = "Plain";
        }

        private void Page_Load(object sender, System.EventArgs e)
        {
            ProductName.Text = ApplicationFriendlyName;
            ProductVersion.Text = HelperClasses.CustomStatsPage.ApplicationVersion;
            STLink.HRef = String.Format("http://www.vendor.example/default.aspx?_prg=SS{0}&_camp=2", HelperClasses.CustomStatsPage.ApplicationVersion);
        }
        #region Web Form Designer generated code
        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
		
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {    
            this.Load += new System.EventHandler(this.Page_Load);
        }
        #endregion
    }
}
