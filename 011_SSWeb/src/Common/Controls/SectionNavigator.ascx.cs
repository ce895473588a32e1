/*
 * Fills the section panel's tree for the section that the request names. Each static page becomes
 * a node whose client command loads the page into the content frame through UpdateFrame; the
 * administrators' Diagnostics node navigates by URL instead. After the section's pages are added,
 * TreeHelper adds its saved nodes. SkinHelper.AdjustTree runs last, over every node added before
 * it.
 */
using System;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Skinning;

namespace SSWeb.Common.Controls
{
    /// <summary>
    /// Panel of the sections that have no panel of their own: the pages of the section, each opened
    /// in the content frame (a site user's settings pages as their requirements allow), and the nodes
    /// TreeHelper fills (the diagnostics popup, SEO campaigns, site tuning errors).
    /// </summary>
    public class SectionNavigator : SmarterPanelItem
    {
        protected HyperTreeView tvSection;

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            NavigationSection section = NavigationSection.GetCurrentSection(Request);
            // A null section, or a section name not listed here, adds no pages; the saved nodes
            // and the tree adjustment still run.
            switch (section == null ? "" : section.SectionName)
            {
                case "AdminSettings":
                    AddPage(GlobalStrings.Licensing, "Admin/frmLicenseManager.aspx", "");
                    AddPage(GlobalStrings.Servers, "Admin/frmServers.aspx", "");
                    AddPage(GlobalString("@AllServiceStatus"), "Admin/frmAllServiceStatus.aspx", "");
                    AddPage(GlobalString("@AllServiceSettings"), "Admin/frmAllServiceSettings.aspx", "");
                    AddPage(GlobalString("@ServerDefaults"), "Admin/Defaults/frmServerDefaults.aspx", "");
                    AddPage(GlobalStrings.SiteDefaults, "Admin/frmDefaultSiteSettings.aspx", "");
                    AddPage(GlobalStrings.ExtensionSettings, "Admin/frmExtensionSettings.aspx", "");
                    AddPage(GlobalStrings.SMTPSettings, "Admin/frmEmailReportSettings.aspx", "");
                    AddPage(GlobalStrings.Skins, "Admin/frmSkins.aspx", "");
                    AddPage(GlobalString("@IISImport"), "Admin/frmIISImport.aspx", "");
                    AddPage(GlobalString("@ActivityStats"), "Admin/frmActivityStats.aspx", "");
                    AddPage(GlobalStrings.ViewLogs, "Admin/frmViewLogs.aspx", "");
                    AddPage(GlobalString("@SelfDiagnostic"), "Admin/SelfDiagnostic.aspx", "");
                    // Unlike the nodes that AddPage creates, this one carries a NavigateUrl rather
                    // than an UpdateFrame command.
                    tvSection.Nodes.Add(new HyperTreeViewNode { Text = GlobalString("@Diagnostics"), Value = "AdminDiagnostic", NavigateUrl = WebPath.VirtualAppPath + "frmCheckUp.aspx", ShowLoadingIndicator = false });
                    break;
                case "UserSeo":
                    AddPage(GlobalStrings.SeoCampaigns, "Client/frmSeoCampaignsOverview.aspx", "SeoReportItems");
                    break;
                case "UserSiteTuning":
                    AddPage(GlobalStrings.SiteTuning, "Client/frmSiteTuning.aspx", "SiteTuningTypes");
                    break;
                case "UserSettings":
                    AddPage(Strings.MENU.MySettings, "Client/frmUser.aspx?action=mysettings", "");
                    // The fourth argument becomes the node's Requires attribute; a list such as
                    // SITEADMIN,ALLOWSKINOVERRIDE is stored as one comma-separated string.
                    AddPage(GlobalStrings.Users, "Client/frmUsers.aspx", "", "SITEADMIN");
                    AddPage(GlobalStrings.Skins, "Client/frmSkins.aspx", "", "SITEADMIN,ALLOWSKINOVERRIDE");
                    AddPage(GlobalStrings.SMTPSettings, "Client/frmEmailReportSettings.aspx", "", "ALLOWSMTPOVERRIDE");
                    AddPage(GlobalStrings.ScheduledEmailReports, "Client/frmEmailReports.aspx", "");
                    AddPage(GlobalStrings.FavoriteReports, "Client/frmFavoriteReports.aspx", "");
                    AddPage(Strings.MENU.ImportSettings, "Client/frmImportSettings.aspx", "", "SITEADMIN");
                    AddPage(Strings.MENU.ExportLogs, "Client/frmExportLogs.aspx", "", "LOGSENABLED");
                    break;
            }
            // Runs after the switch, for every section, including one that added no pages.
            TreeHelper.LoadSavedNodes(tvSection);
            SkinHelper.AdjustTree(tvSection.Nodes);
        }

        /// <summary>
        /// requires defaults to null, which adds no attribute at all; an empty string would add an
        /// empty Requires attribute.
        /// </summary>
        private void AddPage(string text, string page, string value, string requires = null)
        {
            // The page path is appended to the application's virtual path, so
            // "Client/frmUsers.aspx" becomes an UpdateFrame call with the app path followed by
            // Client/frmUsers.aspx inside the quotes.
            var node = new HyperTreeViewNode
            {
                Text = text,
                Value = value,
                ClientSideCommand = string.Format("UpdateFrame('{0}');", WebPath.VirtualAppPath + page),
                ShowLoadingIndicator = false
            };
            // Shown or hidden by SkinHelper.AdjustTree, as RootNavigation checks the requirements
            if (requires != null)
                node.Attributes["Requires"] = requires;
            tvSection.Nodes.Add(node);
        }
    }
}
