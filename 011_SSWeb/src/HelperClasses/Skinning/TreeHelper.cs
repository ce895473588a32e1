using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SEO;
using RalveLia.Config.SiteTuning;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using EvbeDex.HyperControls;
using EvbeDex.Web;

namespace SSWeb.HelperClasses.Skinning
{
    /// <summary>
    /// Each filler only runs when its placeholder node exists in the tree, so a page chooses
    /// sections by which placeholders it declares.
    /// </summary>
    public static class TreeHelper
    {
        //
        // Remember that the Value property on the tree node WILL be directly used as SQL Injection.
        // Please use a whitelist if you need to update this!
        //
        public static void LoadSavedNodes(HyperTreeView treeView)
        {
            if (treeView.Nodes.FindNodeByValue("ReportCustom") != null)
                FillTreeItem_ReportCustom(treeView);

            if (treeView.Nodes.FindNodeByValue("AdminDiagnostic") != null)
                FillTreeItem_AdminSettings(treeView);

            if (treeView.Nodes.FindNodeByValue("SeoReportItems") != null)
                FillTreeItem_SeoCollectionReports(treeView);

            if (treeView.Nodes.FindNodeByValue("SiteTuningTypes") != null)
                FillTreeItem_SiteTuningTypes(treeView);
        }

        //
        // Remember that the Value property on the tree node WILL be directly used as SQL Injection.
        // Please use a whitelist if you need to update this!
        //
        private static void FillTreeItem_AdminSettings(HyperTreeView tvAdminSettings)
        {
            var diagnosticsNode = tvAdminSettings.Nodes.FindNodeByValue("AdminDiagnostic");
            // The NavigateUrl is inserted between double quotes in script without escaping, so it
            // must not contain a quote.
            diagnosticsNode.Attributes["ClientSideCommand"] =
                string.Format("GenericPopup(\"{0}\", \"CheckupWindow\", \"width=700,height=850,resizable=no,scrollbars=yes,status=no,toolbar=no\");", diagnosticsNode.NavigateUrl);
        }

        //
        // Remember that the Value property on the tree node WILL be directly used as SQL Injection.
        // Please use a whitelist if you need to update this!
        //
        private static void FillTreeItem_ReportCustom(HyperTreeView tvCustomReports)
        {
            HyperTreeViewNode hyperlinkSavedReports = tvCustomReports.Nodes.FindNodeByValue("ReportCustom");
            List<ListItem> sortedList = SortListItems("custom");

            // With no saved custom reports the placeholder is removed rather than left as an empty
            // folder.
            if (sortedList.Count > 0)
            {
                hyperlinkSavedReports.SpriteClass = "icon-folder";

                foreach (ListItem item in sortedList)
                {
                    string title = item.Text;
                    string id = item.Value;

                    // Report ids are sanitised only as part of the script string; Value carries
                    // the raw guid.
                    var url = string.Format("{0}/Client/frmViewReports.aspx?ReportType=Custom&ReportId={1}", WebPath.VirtualAppPathNS, id);                  

                    hyperlinkSavedReports.Nodes.Add(new HyperTreeViewNode
                    {
                        Text = title,
                        Value = id,
                        ClientSideCommand = string.Format("UpdateFrame('{0}');", XSSHelper.SanitizeForScript(url)),
                        ShowLoadingIndicator = false
                    });
                }
            }
            else
                tvCustomReports.Nodes.Remove(hyperlinkSavedReports);
        }

        private static void FillTreeItem_SeoCollectionReports(HyperTreeView tv)
        {
            Authentication auth = Authentication.ActiveAccount;
            ConfigUser user = ConfigUser.GetOne(auth.SiteID, auth.Username, Authentication.IsImpersonating);
            ConfigSeoSettings seoSettings = ServiceCommunication.GetSeoSettings(user.SiteID); // need to retrieve from Service

            if (seoSettings == null)
                return;

            // Every collection becomes its own top-level node; one whose node cannot be built is
            // skipped.
            if (seoSettings.collections.Length > 0)
            {
                foreach (SeoCollection c in seoSettings.collections)
                {
                    HyperTreeViewNode reportsNode = GetSeoCollectionReportsNode(c);
                    if (reportsNode != null)
                    {
                        // Expanding only when there is a single collection keeps several campaigns
                        // collapsed by default.
                        if (seoSettings.collections.Length < 2)
                            reportsNode.Expanded = true; // if only 1 collection, auto-expand

                        tv.Nodes.Add(reportsNode);
                    }
                }
            }
        }

        private static string GlobalString(string id)
        {
            return ResourceManager.GetGlobalResourceString(id);
        }

        private static void FillTreeItem_SiteTuningTypes(HyperTreeView tv)
        {
            // Site Tuning
            HyperTreeViewNode nodeSiteTuning = tv.Nodes.FindNodeByValue("SiteTuningTypes");
            // The node is built fully but hidden; AdjustTree, if run afterwards, would reset
            // visibility from the TUNINGENABLED requirement.
            nodeSiteTuning.Visible = false; // enabling this feature is deferred until very few popular questions/requests warrant its becoming a more prominent feature
            nodeSiteTuning.Expanded = true;
            nodeSiteTuning.Attributes["Requires"] = "TUNINGENABLED";
            nodeSiteTuning.ImageName = "folder.gif";

            // we sort errors by their textual description, so we first build a dictionary of errortype=>description
            var sortedErrors = new Dictionary<string, string>();
            foreach (ErrorType e in Enum.GetValues(typeof(ErrorType)))
            {
                string txt = GlobalString(string.Format("~SiteTuning_{0}", e));
                // Skips error types with no resource text, taken to be those whose lookup returns
                // markup starting with "<span".
                if (!txt.StartsWith("<span"))
                    sortedErrors.Add(txt, e.ToString());
            }

            // Sorting by description gives the user an alphabetical list whatever the enum order.
            foreach (KeyValuePair<string, string> y in sortedErrors.OrderBy(p => p.Key))
            {
                var url = string.Format("{0}Client/frmSiteTuningErrors.aspx?type={1}", WebPath.VirtualAppPath, y.Value);
                var subnode = new HyperTreeViewNode
                    {
                        Text = y.Key,
                        Value = y.Value,
                        ClientSideCommand = string.Format("UpdateFrame('{0}');", XSSHelper.SanitizeForScript(url)),
                        ShowLoadingIndicator = false
                    };
                nodeSiteTuning.Nodes.Add(subnode);
            }
        }

        //
        // Remember that the Value property on the tree node WILL be directly used as SQL Injection.
        // Please use a whitelist if you need to update this!
        //
        private static HyperTreeViewNode GetSeoCollectionReportsNode(SeoCollection collection)
        {
            var hyperlinkSeoReports = new HyperTreeViewNode();

            // Any failure, such as a null collection, drops the whole campaign node instead of
            // adding a partial one.
            try
            {
                hyperlinkSeoReports.Text = collection.name;
                hyperlinkSeoReports.Expanded = false;
                hyperlinkSeoReports.Attributes["Requires"] = "SEOENABLED";
                hyperlinkSeoReports.ImageName = "folder.gif";



                // First node is the campaign overview node.
                var urlOverview = string.Format("{0}Client/frmSeoCampaignOverview.aspx?SeoId={1}", WebPath.VirtualAppPath, collection.siteId);
                var newNodeOverview = new HyperTreeViewNode
                {
                    Text = GlobalStrings.CampaignDetails,
                    Value = "Overview_" + collection.guid,
                    ClientSideCommand = string.Format("UpdateFrame('{0}');", XSSHelper.SanitizeForScript(urlOverview)),
                    ShowLoadingIndicator = false
                };
                hyperlinkSeoReports.Nodes.Add(newNodeOverview);
                
                // Add each report
                AddSeoCollectionReportTreeNode(hyperlinkSeoReports, "Seo_CompetitivePageRank", collection, GlobalStrings.ReportItem_SeoCompetitivePageRank);
                AddSeoCollectionReportTreeNode(hyperlinkSeoReports, "Seo_PageRankTrends", collection, GlobalStrings.ReportItem_SeoPageRankTrends);
                AddSeoCollectionReportTreeNode(hyperlinkSeoReports, "Seo_CompetitiveRankings", collection, GlobalStrings.ReportItem_SeoCompetitiveRankings);
                AddSeoCollectionReportTreeNode(hyperlinkSeoReports, "Seo_SearchEngineRankings", collection, GlobalStrings.ReportItem_SeoSearchEngineRankings);
                AddSeoCollectionReportTreeNode(hyperlinkSeoReports, "Seo_KeywordRankings", collection, GlobalStrings.ReportItem_SeoKeywordRankings);
                AddSeoCollectionReportTreeNode(hyperlinkSeoReports, "Seo_KeywordRankingTrends", collection, GlobalStrings.ReportItem_SeoKeywordRankingTrends);
                AddSeoCollectionReportTreeNode(hyperlinkSeoReports, "Seo_CompetitiveVisibility", collection, GlobalStrings.ReportItem_SeoCompetitiveVisibility);
                AddSeoCollectionReportTreeNode(hyperlinkSeoReports, "Seo_Visibility", collection, GlobalStrings.ReportItem_SeoVisibility);
                AddSeoCollectionReportTreeNode(hyperlinkSeoReports, "Seo_VisibilityTrends", collection, GlobalStrings.ReportItem_SeoVisibilityTrends);
            }
            catch
            {
                return null;
            }

            return hyperlinkSeoReports;
        }

        //
        // Remember that the Value property on the tree node WILL be directly used as SQL Injection.
        // Please use a whitelist if you need to update this!
        //
        private static void AddSeoCollectionReportTreeNode(
            HyperTreeViewNode parentNode,
            string reportId,
            SeoCollection collection,
            string nodeText)
        {
            var url = string.Format("{0}Client/frmViewReports.aspx?ReportType=ReportItem&subReportName={1}&collection={2}", WebPath.VirtualAppPath, reportId, collection.guid);            
            
            // All report nodes in a collection share the same Value, the collection guid; only the
            // URL tells them apart.
            var newNode = new HyperTreeViewNode
                {
                    Text = nodeText,
                    Value = collection.guid,
                    ClientSideCommand = string.Format("UpdateFrame('{0}');", XSSHelper.SanitizeForScript(url)),
                    ShowLoadingIndicator = false
                };
            parentNode.Nodes.Add(newNode);
        }

        //
        // Remember that the Value property on the tree node WILL be directly used as SQL Injection.
        // Please use a whitelist if you need to update this!
        //
        private static List<ListItem> SortListItems(string rptType)
        {
            var sortedList = new DataTable();
            sortedList.Columns.Add("Title", typeof(string));
            sortedList.Columns.Add("ID", typeof (string));

            Authentication auth = Authentication.ActiveAccount;
            ConfigUser user = ConfigUser.GetOne(auth.SiteID, auth.Username, Authentication.IsImpersonating);
            // Only "custom" is recognised, case-insensitively; any other type returns an empty
            // list.
            string strRptType = rptType.ToLowerInvariant();

            if (strRptType == "custom")
            {
                foreach (CustomReport cr in new List<CustomReport>(user.CustomReports))
                {
                    DataRow dr = sortedList.NewRow();
                    dr["Title"] = cr.name;
                    dr["ID"] = cr.guid;
                    sortedList.Rows.Add(dr);
                }
            }

            // Sorted by title ascending through DataTable.Select; ids become strings.
            return (from DataRow row in sortedList.Select("", "[Title] ASC") select new ListItem { Text = row["Title"].ToString(), Value = row["ID"].ToString() }).ToList();
        }
    }
}
