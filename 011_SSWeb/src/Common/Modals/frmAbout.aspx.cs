using System;
using EvbeDex.Common;
using SSWeb.HelperClasses;


namespace SSWeb.Common.Modals
{
    public partial class frmAbout : CustomPage
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.ProductName_Short;
            ProductName.Text = CustomPage.ApplicationFriendlyName;
            ProductVersion.Text = "Version " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3);
            CopyrightInfo.Text = "Copyright " + ResourceManager.CopyrightHtml;
            RightsInfo.Text = "All rights reserved.";
            aboutDisclaimer.Text = "This software is protected by copyright law. Unauthorized reproduction or distribution of this software, or any portion thereof, may result in severe civil and criminal penalties, and will be prosecuted to the maximum extent possible under the law.";
        }
    }
}
