/*
 * Shows an admin view of one site, chosen by the SiteID query value: its run state, current job,
 * error text and a paged import history grid. On every request Page_Load calls SetStatus, which
 * asks the site's server for the current job and errors, checks that the service answers, and then
 * calls RefreshPage to show the Start, Pause and Disable cells that fit the stored action. On the
 * first load, and again on paging or Refresh, OnGoClick first syncs a moving, reimporting or
 * reprocessing site's action with its remote service, then loads and binds the history. The Start,
 * Pause and Disable buttons change the site's state and call SetStatus again so the page shows the
 * result. The grid page number and sort text live in ViewState across postbacks.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace SSWeb.Admin
{
	/// <summary>
	/// Summary description for frmSiteStatus.
	/// </summary>
	public class frmSiteStatus : SSWeb.HelperClasses.CustomPage
	{
		#region Page Constants reserved for page string keys.

		/// <summary>
		/// Keys passed to PageString for localized labels; PAGE_LastTimeStamp also names the
		/// timestamp column read from each history row in OnGoClick, so renaming it changes both
		/// uses.
		/// </summary>
		private const string PAGE_FileName = "FileName";
		private const string PAGE_LastTimeStamp = "LastTimeStamp";
		private const string PAGE_GoodRows = "GoodRows";
		private const string PAGE_Moving = "Moving";
		private const string PAGE_ReImporting = "ReImporting";
		private const string PAGE_ReProcessingStats = "ReProcessingStats";
		private const string PAGE_Paused = "Paused";
		private const string PAGE_Disabled = "Disabled";
		private const string PAGE_Running = "Running";
		private const string PAGE_BadRows = "BadRows";
		private const string PAGE_WaitForMoveToFinish = "WaitForMoveToFinish";
		private const string PAGE_EmailReportsProcessedSuccessfully = "EmailReportsProcessedSuccessfully";
		private const string PAGE_Update = "Update";

		#endregion

		#region Page Controls

		protected System.Web.UI.WebControls.Label lblServiceStatus;
		protected System.Web.UI.WebControls.Label CurrentAction;
		protected System.Web.UI.WebControls.Label ErrorList;
		protected EvbeDex.Web.Controls.CustomPageTitle Custompagetitle2;
		protected SSWeb.Skins._controls.SkinTextImageButton Refresh;
		protected SSWeb.Skins._controls.SkinTextImageButton Skintextimagebutton1;
		protected SSWeb.Skins._controls.IconBarSeparator IconBarSeparator1;
		protected System.Web.UI.WebControls.Label RowCounterLabel;
		protected System.Web.UI.WebControls.Label NavigationLabel;
		protected System.Web.UI.HtmlControls.HtmlTableRow FooterLabelRow;
		protected ComponentArt.Web.UI.Menu ActionMenu;
		protected System.Web.UI.WebControls.Label SiteNameTitle;
		protected EvbeDex.Web.Controls.HoverGrid dgResults;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel1;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel2;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel3;
		protected SSWeb.Skins._controls.SkinTextImageButton StartSite;
		protected SSWeb.Skins._controls.SkinTextImageButton PauseSite;
		protected SSWeb.Skins._controls.SkinTextImageButton DisableSite;
		protected System.Web.UI.HtmlControls.HtmlTableCell StartCol;
		protected System.Web.UI.HtmlControls.HtmlTableCell PauseCol;
		protected System.Web.UI.HtmlControls.HtmlTableCell DisableCol;
		protected System.Web.UI.HtmlControls.HtmlTableCell BlankCol2;
		protected System.Web.UI.HtmlControls.HtmlTableCell BlankCol;
		protected System.Web.UI.WebControls.Literal NoMenuPlaceholder;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel4;

		#endregion

		public frmSiteStatus()
		{
			SkinPart = "SystemAdmin";
		}

		#region Page Actions

		/// <summary>
		/// SetStatus runs on every request, before postback event handlers, so the status labels
		/// are filled even when a handler only redirects. Paging and sort are reset and the history
		/// is bound only on the first load; on postbacks the grid and button handlers rebind. A
		/// page value that is not a number is dropped by the empty catch and leaves page 0, while
		/// for example ?page=2 selects the third grid page.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{			
			ResultSuccess = "";
			ErrorText = "";

			SetStatus();

			// Set Stuff
			RalveLia.Config.ConfigSite cs = RalveLia.Config.ConfigSite.GetOne(Convert.ToInt32(Request.QueryString["SiteID"]));
			DomainTitle = cs.Name;

			SiteNameTitle.Text = DomainTitle;

			cs = null;

			// Build Action Menu
			HelperClasses.MENU_Functions.BuildSiteActionMenu(ActionMenu, this, "frmSiteStatus.aspx?SiteID=" + Request.QueryString["SiteID"]);
			
			if (!IsPostBack) 
			{
				CurrentPage = 0;
				SortString = "";
				if(Request.QueryString["page"] != null && Request.QueryString["page"] != "")
				{
					try
					{
						CurrentPage = Convert.ToInt32(Request.QueryString["page"]);

						if(CurrentPage > -1)
							dgResults.CurrentPageIndex = CurrentPage;
					}
					catch{}
				}
			
				OnGoClick();
			}		
		}

		/// <summary>
		/// CurrentPage integer property for the history grid
		/// </summary>
		private int CurrentPage
		{
			get
			{
				// Unboxing cast: reading this before anything is stored throws, so the first-load
				// branch of Page_Load sets it before OnGoClick reads it.
				return((int)ViewState["___PageNum"]);
			}

			set
			{
				ViewState["___PageNum"] = value;
			}
		}
		
		/// <summary>
		/// Sort expression for the history grid
		/// </summary>
		private string SortString
		{
			get
			{
				// An empty string means OnGoClick falls back to its default order, descending by
				// file name.
				return((string)ViewState["___SortName"]);
			}

			set
			{
				ViewState["___SortName"] = value;
			}
		}

		private void SetStatus()
		{
			// Set max rows per page (default only)
			DataTable dtLogHistory;
			// Fifteen rows per grid page, the same size OnGoClick sets before binding.
			int maxRows = 15;
			if (maxRows == 0)
				dgResults.AllowPaging = false;
			else
			{
				dgResults.AllowPaging = true;
				dgResults.PageSize = maxRows;
			}
			
			// Get server
			string serverIP = "";
			// If the site's server cannot be looked up, the method returns before any query and
			// RefreshPage is not reached.
			try
			{
				serverIP = GetServerIP(Convert.ToInt32(Request.QueryString["SiteID"]));
			}
			catch
			{
				ErrorText = PageString("Error_FailedToGetServerIP");
				return;
			}

			
			try
			{
				// Get current log
				dtLogHistory = HelperClasses.ServiceCommunication.ExecuteQuery(serverIP, "select * from " + "SiteCurrentStatus(" + Convert.ToInt32(Request.QueryString["SiteID"]) + ")", HelperClasses.XmlAppSettings.QueryTimeoutSeconds*1000).TableData;
				// Only the first row is read; an empty result throws here and falls into the catch
				// that blanks both labels.
				string cAction = dtLogHistory.Rows[0]["currentAction"].ToString();

                if (cAction == "")
                {
                    CurrentAction.Text = "";
                }
                else
                {
                    // The action name picks a localized format string by key, "@SiteStatus_"
                    // followed by the action, and currentActionData fills its {0} placeholder.
                    CurrentAction.Text = string.Format(GlobalString("@SiteStatus_" + cAction), dtLogHistory.Rows[0]["currentActionData"].ToString());
                }
				// Each CRLF in the error text becomes two br tags, so each error shows as its own
				// paragraph in the label.
				ErrorList.Text = dtLogHistory.Rows[0]["errors"].ToString().Replace("\r\n","<br><br>");

			}
			catch
			{
				// Blank out the current job and error boxes.
				// This is only really needed if the only thing that fails is this.
				CurrentAction.Text = "";
				ErrorList.Text = "";
			}
			// These fallbacks also cover the catch path, so a failed status query shows Idle and
			// OK instead of empty labels.
			if (CurrentAction.Text.Length == 0)
				CurrentAction.Text = GlobalString("@Idle");

			if (ErrorList.Text.Length == 0) 
				ErrorList.Text = GlobalString(GLOBAL_OK);

			// The rows of this query are not displayed; it only proves that the service answers
			// for the site: no rows or a failure sets the error and skips RefreshPage.
			string strSQL = "select * from site_status where siteid = " + Convert.ToInt32(Request.QueryString["siteid"]);

			try
			{
				dtLogHistory = HelperClasses.ServiceCommunication.ExecuteQuery(serverIP, strSQL, HelperClasses.XmlAppSettings.QueryTimeoutSeconds*1000).TableData;

				if (dtLogHistory.Rows.Count == 0)
				{
					ErrorText = PageString("Error_FailedToContactService");
					return;
				}
			}
			catch
			{
				ErrorText = PageString("Error_FailedToContactService");
				return;
			}

			// More actions
			RefreshPage();
		}

		/// <summary>
		/// Reads the site's settings again by id and sets which action cells and which of menu and
		/// placeholder are visible from the stored CurrentAction, compared in lower case. Missing
		/// settings hide the menu, show its placeholder and report a loading error.
		/// </summary>
		protected void RefreshPage()
		{
			RalveLia.Config.ConfigSiteSettings ss = RalveLia.Config.ConfigSiteSettings.GetOne(Convert.ToInt32(Request.QueryString["siteid"]));
			if (ss == null) 
			{
				ErrorText = PageString("Error_LoadingFailed");
				ActionMenu.Visible = false;
				NoMenuPlaceholder.Visible = true;
			} else {
				// Hide everything, so that we only have to show, not hide
				ActionMenu.Visible = false;
				StartCol.Visible = false;
				DisableCol.Visible = false;
				PauseCol.Visible = false;
				BlankCol.Visible = false;
				BlankCol2.Visible = false;
				switch (ss.CurrentAction.ToLower())
				{
					// While a move, reimport or reprocess runs, only the filler cell shows: no
					// state buttons and no menu, so none of the actions are offered until the job
					// ends.
					case "moving":
						BlankCol2.Visible = true;
						lblServiceStatus.Text = PageString(PAGE_Moving);
						break;
					case "reimporting":
						BlankCol2.Visible = true;
						lblServiceStatus.Text = PageString(PAGE_ReImporting);
						break;
					case "reprocessing":
						BlankCol2.Visible = true;
						lblServiceStatus.Text = PageString(PAGE_ReProcessingStats);
						break;
					case "reprocessing2":
						BlankCol2.Visible = true;
						lblServiceStatus.Text = PageString(PAGE_ReProcessingStats);
						break;
					// Paused offers Start and Disable plus the action menu.
					case "paused":
						DisableCol.Visible = true;
						StartCol.Visible = true;
						lblServiceStatus.Text = PageString(PAGE_Paused);
						ActionMenu.Visible = true;
						break;
					// Disabled offers only Start, with a filler cell where the other button would
					// be; the menu stays hidden.
					case "disabled":
						BlankCol.Visible = true;
						StartCol.Visible = true;
						lblServiceStatus.Text = PageString(PAGE_Disabled);
						break;
					// Any other value, including an empty one, counts as running and offers Pause
					// and Disable plus the menu.
					default:
						PauseCol.Visible = true;
						DisableCol.Visible = true;
						lblServiceStatus.Text = PageString(PAGE_Running);
						ActionMenu.Visible = true;
						break;
				}
				// Keeps exactly one of the menu and its placeholder visible.
				NoMenuPlaceholder.Visible = !ActionMenu.Visible;
			}
		}

		#endregion

		#region Web Form Designer generated code
		
		/// <summary>
		/// OnInit
		/// </summary>
		/// <param name="e"></param>
		protected override void OnInit(EventArgs e)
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
			this.ActionMenu.ItemSelected += new ComponentArt.Web.UI.Menu.ItemSelectedEventHandler(this.ActionMenu_ItemSelected);
			this.Refresh.Click += new System.EventHandler(this.Refresh_Click);
			this.Skintextimagebutton1.Click += new System.EventHandler(this.Skintextimagebutton1_Click);
			this.StartSite.Click += new System.EventHandler(this.StartSite_Click);
			this.PauseSite.Click += new System.EventHandler(this.PauseSite_Click);
			this.DisableSite.Click += new System.EventHandler(this.DisableSite_Click);
			this.dgResults.PageIndexChanged += new System.Web.UI.WebControls.DataGridPageChangedEventHandler(this.dgResults_PageIndexChanged);
			this.Load += new System.EventHandler(this.Page_Load);
			
		}
		#endregion

		#region Main web events

		/// <summary>
		/// PageIndexChanged event for the history grid
		/// </summary>
		/// <param name="source"></param>
		/// <param name="e"></param>
		private void dgResults_PageIndexChanged(object source, System.Web.UI.WebControls.DataGridPageChangedEventArgs e)
		{
			// The new index is stored first because OnGoClick copies CurrentPage into the grid
			// before binding.
			CurrentPage = e.NewPageIndex;
			OnGoClick();
		}

		/// <summary>
		/// OnClick event for SortCommand
		/// </summary>
		/// <param name="source"></param>
		/// <param name="e"></param>
		private void dgResults_SortCommand(object source, System.Web.UI.WebControls.DataGridSortCommandEventArgs e)
		{	
			if(SortString == e.SortExpression && !SortString.EndsWith(" desc"))
				SortString += " desc";
			else
				SortString = e.SortExpression;

			OnGoClick();
		}

		#endregion

		#region HELPERS

		/// <summary>
		/// Small helper function to return the server IP of the server that owns this site.
		/// </summary>
		/// <param name="SiteID"></param>
		/// <returns></returns>
		private string GetServerIP(int SiteID)
		{
			// Loads the site record and then the server it belongs to; an exception here is caught
			// in SetStatus and reported as a failed server lookup.
			RalveLia.Config.ConfigServer cs = RalveLia.Config.ConfigSite.GetOne(SiteID).GetServer();
			return cs.IP;
		}
		#endregion

		#region Page Events

		/// <summary>
		/// Loads the import history for the site
		/// </summary>
		private void OnGoClick()
		{
			dgResults.CurrentPageIndex = CurrentPage;
			dgResults.AllowPaging = true;
			dgResults.PageSize = 15;
            
			DataTable dtHostHistory;

			// Check the current site action
			RalveLia.Config.ConfigSiteSettings dws = RalveLia.Config.ConfigSiteSettings.GetOne(Convert.ToInt32(Request.QueryString["SiteID"]));
			// Without settings there is nothing to sync: RefreshPage shows the loading error and
			// the history is not loaded.
			if (dws == null)
			{
				RefreshPage();
				return;
			}
			// For a moving site, ask the server that currently holds it for its status through a
			// remoting proxy built from that server's IP.
			if (dws.CurrentAction.ToLower() == "moving")
			{
				RalveLia.Config.ConfigSite cs = RalveLia.Config.ConfigSite.GetOne(dws.SiteID);
				RalveLia.Config.ConfigServer ss = RalveLia.Config.ConfigServer.GetOne(dws.ServerID);

				RalveLia.Config.Remoting.Interfaces.ISiteList obj = (RalveLia.Config.Remoting.Interfaces.ISiteList)Activator.GetObject(typeof(RalveLia.Config.Remoting.Interfaces.ISiteList), string.Format("tcp://{0}:50003/SiteList", ss.IP));
				try
				{
					// The server's service key goes with the query, and a reply carrying a
					// different site id is ignored.
					RalveLia.Config.Remoting.POCO.QueryStatusReturn result = obj.QueryStatusForSite(ss.ServiceKey, dws.SiteID);
					if (result.SiteID == dws.SiteID)
					{
						HelperClasses.Utility.Log.Trace("Site " + dws.DomainName + " is moving.  Remote status is " + result.Status + ":" + result.MoveStatus, "Move.log");
						// An empty remote status means the move has finished, so the Move values
						// become the live ones. Each live field is copied from its Move partner
						// before that partner is cleared; reversing the order would lose the
						// destination, e.g. MoveServerID 7 becomes ServerID 7 and only then is
						// MoveServerID set to 0.
						if (result.Status == "")
						{
							dws.MoveStatus = result.MoveStatus;
							dws.CurrentAction = result.Status;
							dws.MoveDestIP = "";
							
							// set up server ID's
							dws.ServerID = dws.MoveServerID;
							dws.MoveServerID = 0;

							// rename logfiles locations in DB
							dws.SmarterLogPath = dws.MoveSmarterLogPath;
							dws.MoveSmarterLogPath = "";
							dws.LogFilePath = dws.MoveLogFilePath;
							dws.MoveLogFilePath = "";

							dws.Save();

							// update site server id
							cs.ServerID = dws.ServerID;
							cs.Save();
							HelperClasses.ServiceCommunication.UpdateOneSite(cs.ID);

							ErrorText = PageString(PAGE_WaitForMoveToFinish);
						}
						else
						{
							// While the move is still running, the remote status and move progress
							// are stored so the status label reflects them.
							dws.CurrentAction = result.Status;
							dws.MoveStatus = result.MoveStatus;
							dws.Save();
						}
					}
				}
				catch (Exception ex) 
				{
					// Remote failures are only logged; the page goes on with the action already
					// stored.
					HelperClasses.Utility.Log.Trace(ex);
				}
			}
			else if (dws.CurrentAction.ToLower() == "reimporting" || dws.CurrentAction.ToLower() == "reprocessing" || dws.CurrentAction.ToLower() == "reprocessing2")
			{
				// Reimport and reprocess only copy the remote status back; once it comes back
				// empty, RefreshPage's default case treats the site as running again.
				RalveLia.Config.ConfigServer ss = RalveLia.Config.ConfigServer.GetOne(dws.ServerID);

				RalveLia.Config.Remoting.Interfaces.ISiteList obj = (RalveLia.Config.Remoting.Interfaces.ISiteList)Activator.GetObject(typeof(RalveLia.Config.Remoting.Interfaces.ISiteList), string.Format("tcp://{0}:50003/SiteList", ss.IP));
				try
				{
					RalveLia.Config.Remoting.POCO.QueryStatusReturn result = obj.QueryStatusForSite(ss.ServiceKey, dws.SiteID);
					if (result.SiteID == dws.SiteID)
					{
						dws.CurrentAction = result.Status;
						dws.Save();
					}						
				}
				catch (Exception ex) 
				{
					HelperClasses.Utility.Log.Trace(ex);
				}
			}
			
			// Runs after the sync so the buttons match any status just saved.
			RefreshPage();

			string strSQL = "select * from site_import_history(" + Convert.ToInt32(Request.QueryString["SiteID"]) + ") order by filename desc";
			if (SortString != "")
				strSQL = "select * from site_import_history(" + Convert.ToInt32(Request.QueryString["SiteID"]) + ") order by " + SortString;

			try
			{
				dtHostHistory = HelperClasses.ServiceCommunication.ExecuteQueryOnSite(Request.QueryString["SiteID"], strSQL).TableData;
			}
			catch
			{
				ErrorText = PageString("Error_FailedToContactService");
				return;
			}

			// LastTimeStamp holds a Windows file time in 100-nanosecond ticks since 1601 UTC; zero
			// marks an import still in progress and is shown as text instead of a date.
			dtHostHistory.Columns.Add("LastTimeStampFormatted");
			foreach (DataRow row in dtHostHistory.Rows)
			{
				// The cast requires a 64-bit integer column; any other type throws and ends the
				// loop.
				long field = (long)row[PAGE_LastTimeStamp];
				if (field == 0)
					row["LastTimeStampFormatted"] = "Importing...";
				else
					row["LastTimeStampFormatted"] = DateTime.FromFileTimeUtc(field).ToShortDateString() + " " + DateTime.FromFileTimeUtc(field).ToShortTimeString();
			}
			
			// The counter shows all history rows, not just those on the current grid page.
			RowCounterLabel.Text = string.Format(GlobalString("@RowCounter"), dtHostHistory.Rows.Count.ToString());

			// Headers are set by position, so the grid's first four columns must stay file name,
			// timestamp, good rows and bad rows in that order; the bad-row check below reads cells
			// 2 and 3 the same way.
			dgResults.Columns[0].HeaderText = PageString(PAGE_FileName);
			dgResults.Columns[1].HeaderText = PageString(PAGE_LastTimeStamp);
			dgResults.Columns[2].HeaderText = PageString(PAGE_GoodRows);
			dgResults.Columns[3].HeaderText = PageString(PAGE_BadRows);

			dgResults.DataSource = dtHostHistory;
			dgResults.DataBind();

			// The pager fills {0} with a page number, and Page_Load reads it back from the page
			// query value on the next first load.
			string URL = "frmSiteStatus.aspx?SiteID=" + Request.QueryString["SiteID"] + "&page={0}";
			NavigationLabel.Text = HelperClasses.GridFunctions.GetPagerText(this, dgResults, URL);

			FooterLabelRow.Visible = (dtHostHistory.Rows.Count > 0);

			// Only items on the current grid page are checked.
			foreach (DataGridItem row in dgResults.Items)
			{
				try
				{
					// Bad rows as a percent of all rows, with 1 added so zero counts do not divide
					// by zero: good 60 and bad 40 give 4000/101 = 39, over 30, so flagged; good 70
					// and bad 30 give 3000/101 = 29, not flagged. Cells that do not parse as
					// integers are skipped by the empty catch.
					if (100L*int.Parse(row.Cells[3].Text) / (int.Parse(row.Cells[2].Text) + int.Parse(row.Cells[3].Text) + 1) > 30)
					{
						row.Cells[3].BackColor = Color.Red;
						row.Cells[3].ForeColor = Color.White;
						ErrorText = PageString("Error_LogFilesExceededMaxBadRows");
					}
				}
				catch {}
			}
		}

		/// <summary>
		/// A failure only sets the error text; SetStatus runs either way so the labels and buttons
		/// show the state after the attempt.
		/// </summary>
		private void DoDisableSite()
		{
			try {
				RalveLia.Config.ConfigSite.Disable(Convert.ToInt32(Request.QueryString["siteid"]));
			} catch (Exception ex) {
				ErrorText = ex.Message;
			}
			SetStatus();
		}

		/// <summary>
		/// Same pattern as disable: the error message is shown and SetStatus redraws the state.
		/// </summary>
		private void DoPauseSite()
		{
			try {
				RalveLia.Config.ConfigSite.Pause(Convert.ToInt32(Request.QueryString["siteid"]));
			} catch (Exception ex) {
				ErrorText = ex.Message;
			}
			SetStatus();
		}

		/// <summary>
		/// Same pattern for starting the site, followed by the same status redraw.
		/// </summary>
		private void DoRunSite()
		{
			try {
				RalveLia.Config.ConfigSite.Run(Convert.ToInt32(Request.QueryString["siteid"]));
			} catch (Exception ex) {
				ErrorText = ex.Message;
			}
			SetStatus();
		}

		private void btnSendReports_Click(object sender, System.EventArgs e)
		{
		}

		private void btnReImport_Click(object sender, System.EventArgs e)
		{
			// redirect
			Response.Redirect("frmReImport.aspx?SiteID=" + Request.QueryString["SiteID"]);
		}

		private void btnReProcess_Click(object sender, System.EventArgs e)
		{
			// redirect
			Response.Redirect("frmReprocessSite.aspx?SiteID=" + Request.QueryString["SiteID"]);
		}

		private void btnMove2_Click(object sender, System.EventArgs e)
		{
			// redirect
			Response.Redirect("frmMoveSite.aspx?SiteID=" + Request.QueryString["SiteID"]);
		}

		/// <summary>
		/// Resets the page and sort, then reloads the history; SetStatus has already run in
		/// Page_Load for this request.
		/// </summary>
		private void Refresh_Click(object sender, System.EventArgs e)
		{
			CurrentPage = 0;
			SortString = "";
			OnGoClick();
		}

		private void Skintextimagebutton1_Click(object sender, System.EventArgs e)
		{
		
		}

		/// <summary>
		/// Each known item id redirects to its page with the site id, and MoveSite also passes
		/// back=frmSiteStatus; any other id does nothing.
		/// </summary>
		private void ActionMenu_ItemSelected(object sender, ComponentArt.Web.UI.MenuItemEventArgs e)
		{
			try
			{
				switch(e.Item.ID)
				{
					case "ReprocessSite":
						Response.Redirect("frmReprocessSite.aspx?SiteID=" + Request.QueryString["SiteID"]);
						break;
					case "ReimportSite":
						Response.Redirect("frmReImport.aspx?SiteID=" + Request.QueryString["SiteID"]);
						break;
					case "MoveSite":
						Response.Redirect("frmMoveSite.aspx?back=frmSiteStatus&SiteID=" + Request.QueryString["SiteID"]);
						break;
					case "Diagnostics":
						Response.Redirect("frmDiagnostics.aspx?SiteID=" + Request.QueryString["SiteID"]);
						break;
				}
			}
			catch(Exception ex)
			{
				ResultFailure = string.Format(PageString("ErrorFailedToSendOuterMsg"), ex.Message);
			}
		}

		private void StartSite_Click(object sender, System.EventArgs e)
		{
			DoRunSite();
		}

		private void PauseSite_Click(object sender, System.EventArgs e)
		{
			DoPauseSite();
		}

		private void DisableSite_Click(object sender, System.EventArgs e)
		{
			DoDisableSite();
		}
		#endregion
	}
}
