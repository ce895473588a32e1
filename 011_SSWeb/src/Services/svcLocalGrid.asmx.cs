/*
 * Serves paged grid data to script callers with session state enabled. GetData picks one of three
 * views by key and builds a grid from that view's metadata. It fills only the requested row window
 * from the view's data source and returns the grid's serializable data for the client to render.
 */
#region Using Directives

using System;
using System.Web;
using System.Web.Services;
using System.Web.UI.WebControls;
using SSWeb.HelperClasses.GridData;
using SSWeb.HelperClasses.GridData.Sites;
using SSWeb.HelperClasses.GridData.CustomReports;
using EvbeDex.HyperControls;
using EvbeDex.Common.Attributes;
using SSWeb.HelperClasses;
using SSWeb.UserControls.PanelBarTemplates;
using SSWeb.Client;
#endregion

namespace SSWeb.Services
{
    [System.Web.Script.Services.ScriptService]        
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.Web.Script.Services.GenerateScriptType(typeof(SuperHyperData))]
    [WebServiceNoDocument]
    public class svcLocalGrid : System.Web.Services.WebService
    {
        /// <summary>
        /// WebMethod(true) enables session state for this call, as it does for GetData below.
        /// </summary>
        [WebMethod(true)]
        public string MarkRead(string key, string sessionKey, string uid) {
           return "";

        }


        [WebMethod(true)]
        public SuperHyperData GetData(string key, string sessionKey, int startRow, int endRow, string selectStart, string selectEnd, int activeRow)
        {
            int totalRows; long version;
            // The key is lower-cased invariantly, so "SitesView" and "sitesview" select the same
            // view. All three cases follow the same order: load metadata, generate the grid, fetch
            // rows startRow to endRow, then bind.
            switch (key.ToLowerInvariant())
            {
                case "sitesview":
                    SiteMetaData md = SiteMetaData.GetLocalInstance();
                    SuperHyperGrid grid = SitesView.GenerateGrid(new SuperHyperGrid(), true, sessionKey, md);
                    grid.DataSource = SitesView.GetGridDataSource(sessionKey, out totalRows, out version, startRow, endRow, md);
                    grid.StartRow = startRow;
                    // The data source returns a version along with the rows, and it is passed to
                    // the client as the grid's dirtyKey string.
                    grid.dirtyKey = version.ToString();
                    grid.TotalRows = totalRows;
                    grid.DataBind();
                    // The label uses the total row count rather than the size of the window: a
                    // window of 20 rows out of 350 still shows 350 in GlobalStrings.GridCounter.
                    grid.Data.labelText = String.Format(GlobalStrings.GridCounter, totalRows);
                    return grid.Data;
                case "customreportsview":
                    CustomReportMetaData crmd = CustomReportMetaData.GetLocalInstance();
                    SuperHyperGrid grid2 = CustomReportsView.GenerateGrid(new SuperHyperGrid(), true, sessionKey, crmd);
                    grid2.DataSource = CustomReportsView.GetGridDataSource(sessionKey, out totalRows, out version, startRow, endRow,crmd);
                    grid2.StartRow = startRow;
                    grid2.dirtyKey = version.ToString();
                    grid2.TotalRows = totalRows;
                    grid2.DataBind();
                    grid2.Data.labelText = String.Format(GlobalStrings.GridCounter, totalRows);
                    return grid2.Data;
                case "frmsitetuningerrors":
                    TuningErrorMetaData tmd = TuningErrorMetaData.GetLocalInstance();
                    SuperHyperGrid tuningGrid = frmSiteTuningErrors.GenerateGrid(new SuperHyperGrid(), true, sessionKey, tmd);
                    tuningGrid.DataSource = frmSiteTuningErrors.GetGridDataSource(sessionKey, out totalRows, out version, startRow, endRow, tmd);
                    tuningGrid.StartRow = startRow;
                    tuningGrid.dirtyKey = version.ToString();
                    tuningGrid.TotalRows = totalRows;
                    tuningGrid.DataBind();
                    tuningGrid.Data.labelText = String.Format(GlobalStrings.GridCounter, totalRows);
                    return tuningGrid.Data;
                // An unrecognised key returns null instead of an empty grid.
                default:
                    return null;


            }
        }
    }
}
