namespace SSWeb.Client
{
    using System;

    using EvbeDex.Web.Controls;

    using SSWeb.HelperClasses;

    /// <summary>
    /// Code behind for the frmDataMine.aspx page.
    /// </summary>
    public class frmDataMineStart : CustomPage
    {
        #region Constants and Fields

        /// <summary>
        /// The global label.
        /// </summary>
        protected GlobalizedLabel GlobalizedLabel1;

        #endregion

        #region Methods

        /// <summary>
        /// Page load for DataMine page
        /// </summary>
        /// <param name="sender">sender object</param>
        /// <param name="e">EventArgs params</param>
        protected void Page_Load(object sender, EventArgs e)
        {  
            Title = GlobalStrings.DataMining;
        }

        #endregion
    }
}
