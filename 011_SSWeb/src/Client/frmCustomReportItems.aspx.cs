/*
 * Lists the items of one custom report, chosen by the "guid" query value, and lets the user delete
 * items, reorder them or add new ones. Delete and move requests arrive as query values on a first
 * load. They change the report's item array, save the user record and redirect to the plain list
 * URL, so a refresh does not repeat the action. The user record and the report are loaded once per
 * request and cached in fields, so every edit changes the same objects that StatUser.Save writes
 * back.
 */
namespace SSWeb.Client
{
	using System;
	using System.Collections;
	using System.Data;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using SSWeb.HelperClasses;
	using RalveLia.Config;
	using SSWeb.HelperClasses.Licensing;

	public class frmCustomReportItems : CustomPage
	{
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel1;
		protected EvbeDex.Web.Controls.HoverGrid HoverGridResults;
		protected EvbeDex.Web.Controls.CustomPageTitle Custompagetitle1;
		protected SSWeb.Skins._controls.SkinTextImageButton AddReportImageButton;
		protected SSWeb.Skins._controls.SkinTextImageButton CancelTextImageButton;
		
		private RalveLia.Config.ConfigUser statUser = null;
		private CustomReport workingCustomReport = null;

		public frmCustomReportItems() 
		{
			SkinPart = "Standard";
		}
		
		#region Properties
		/// <summary>
		/// Loads the active account's user record on first access, passing whether the session is
		/// impersonating, and reuses it for the rest of the request.
		/// </summary>
		private RalveLia.Config.ConfigUser StatUser
		{
			get 
			{
				if (statUser == null)
				{
					RalveLia.Config.ConfigSettings configSettings = RalveLia.Config.AppConfigFile.Settings;
					Authentication authentication = Authentication.ActiveAccount;
					statUser = RalveLia.Config.ConfigUser.GetOne(authentication.SiteID, authentication.Username, Authentication.IsImpersonating);
				}
				return statUser;
			}
		}

		
		/// <summary>
		/// Searches a shallow copy of the user's custom reports and returns the first report whose
		/// guid matches, or null if none does.
		/// </summary>
		private CustomReport GetCustomReport(string guid)
		{
			System.Collections.ArrayList crs = StatUser.CustomReports.Clone();
			foreach (CustomReport cr in crs)
			{
				if (cr.guid == guid)
					return cr;
			}
			return null;
		}
		/// <summary>
		/// Resolved from the "guid" query value. If no report matches, the field stays null and the
		/// search runs again on the next access.
		/// </summary>
		private CustomReport WorkingCustomReport
		{
			get 
			{
				if (workingCustomReport == null)
					workingCustomReport = GetCustomReport(Request.QueryString["guid"]);
				return workingCustomReport;
			}
		}

		private CustomReportRequest GetCustomReportRequest(string guid)
		{
			CustomReportRequest[] crrs = (CustomReportRequest[])WorkingCustomReport.reportItems.Clone();
			foreach (CustomReportRequest crr in crrs)
			{
				if (crr.guid == guid)
					return crr;
			}
			return null;
		}

		/// <summary>
		/// Searches the user's favorite reports directly. A null result lets the grid builder skip
		/// items that point to a favorite that no longer exists.
		/// </summary>
		private FavoriteReportRequest GetFavoriteReport(string guid)
		{
			foreach (FavoriteReportRequest frr in StatUser.FavoriteReports)
			{
				if (frr.guid == guid)
					return frr;
			}
			return null;
		}
		#endregion


		private void Page_Load(object sender, System.EventArgs e)
		{
			//make sure they have the right to view this
			if (Licensing.Functionality != FunctionalityKeyType.Enterprise &&
                Licensing.ProductLicense.SiteLicenses != 1)
				Response.Redirect("frmCustomerWelcome.aspx");

			// The query actions are checked in the order "del", "moveup", "movedown". A delete, or
			// a move that takes place, ends the request with a redirect, so later checks do not
			// run. A move that changes nothing falls through to drawing the grid.
			if (!IsPostBack)
			{
				// Prefixes the title with the quoted report name; for example, report Weekly and
				// title Items give "Weekly" Items.
				Title = string.Format("\"{0}\" {1}",WorkingCustomReport.name, Title);

				//Process any query strings
				string guidDelete = Request.QueryString["del"];
				if (guidDelete != null)
					DeleteReportItem(guidDelete);

				string guidMoveUp = Request.QueryString["moveup"];
				if (guidMoveUp != null)
					Move(guidMoveUp,true);

				string guidMoveDown = Request.QueryString["movedown"];
				if (guidMoveDown != null)
					Move(guidMoveDown,false);

				WriteCustomReportItemsDataGrid();
			}
			
		}

		/// <summary>
		/// Builds one grid row per report item, holding an edit link, a delete link and up/down
		/// move links, all carrying the report guid and the item guid.
		/// </summary>
		private void WriteCustomReportItemsDataGrid()
		{
			CustomReportRequest[] crrs = (CustomReportRequest[])WorkingCustomReport.reportItems.Clone();
			System.Data.DataTable dtCustomReportItems = new System.Data.DataTable();
			dtCustomReportItems.Columns.Add("FriendlyName");
			dtCustomReportItems.Columns.Add("EditURL");
			dtCustomReportItems.Columns.Add("DeleteLink");
			dtCustomReportItems.Columns.Add("NavLinks");

			HoverGridResults.Columns[0].HeaderText = PageString("Move");
			HoverGridResults.Columns[1].HeaderText = PageString("Name");

			foreach (CustomReportRequest crr in crrs)
			{
				//if it is a favorite report, get it
				FavoriteReportRequest frr = null;
				// A non-empty favoriteReportGuid marks an item that takes its display name from a
				// favorite report. If that favorite is gone, the item is hidden from the grid but
				// stays in the report.
				if (crr.favoriteReportGuid.Length > 0)
				{
					frr = GetFavoriteReport(crr.favoriteReportGuid);
					if (frr == null)
					{
						//just move to the next item
						continue;
					}
				}

				string editURL = string.Format("frmCustomReportItem.aspx?edit=true&guid={0}&id={1}",WorkingCustomReport.guid , crr.guid);
				// The link text is the HTML-encoded name, taken from the favorite when there is
				// one, otherwise from the item itself.
				string friendlyName = string.Format("<a href=\"{0}\">{1}</a>", HttpUtility.HtmlAttributeEncode(editURL), HttpUtility.HtmlEncode((frr == null)?crr.friendlyName:frr.friendlyName));
				System.Data.DataRow tempRow;
				tempRow = dtCustomReportItems.NewRow();
				tempRow["FriendlyName"] = friendlyName;
				tempRow["EditURL"] = editURL;
				tempRow["DeleteLink"] = string.Format("<a href='frmCustomReportItems.aspx?guid={0}&del={1}'>", WorkingCustomReport.guid , crr.guid) + GlobalString(GLOBAL_DeleteLower) + "</a>";
				tempRow["NavLinks"] = string.Format("<a href='frmCustomReportItems.aspx?guid={0}&moveup={1}'><img alt='{2}' src='{4}Images/Misc/Up.gif' align=absmiddle border=0></a> <a href='frmCustomReportItems.aspx?guid={0}&movedown={1}'><img alt='{3}' src='{4}Images/Misc/Down.gif' align=absmiddle border=0></a> ", WorkingCustomReport.guid, crr.guid, PageString("up"), PageString("down"), Global.SelectedSkinVPath);
				dtCustomReportItems.Rows.Add(tempRow);
			}

			HoverGridResults.DataSource = dtCustomReportItems; 
			HoverGridResults.DataBind();
		}

		/// <summary>
		/// Rebuilds the item array without every item whose guid matches. If nothing matches, the
		/// array is unchanged but is still saved, and the page still redirects.
		/// </summary>
		private void DeleteReportItem(string guid)
		{
			ArrayList newCustomReportRequests = new ArrayList();
			foreach (CustomReportRequest crr in WorkingCustomReport.reportItems)
			{
				if (crr.guid != guid)
					newCustomReportRequests.Add(crr);
			}

			WorkingCustomReport.reportItems = (CustomReportRequest[])newCustomReportRequests.ToArray(typeof(CustomReportRequest));
			StatUser.Save();
			Response.Redirect(string.Format("frmCustomReportItems.aspx?guid={0}", WorkingCustomReport.guid));
		}

		/// <summary>
		/// First renumbers each item's order to its current array position, so order equals index.
		/// It then swaps the order values of the chosen item and its neighbour.
		/// </summary>
		private void Move(string guid, bool moveUp)
		{
			CustomReportRequest[] crrs = (CustomReportRequest[])WorkingCustomReport.reportItems.Clone();

			CustomReportRequest currCRR = null;
			CustomReportRequest swapCRR = null;
			//assign a number for orders to start fresh
			for (int i=0;i<crrs.Length;i++)
			{
				CustomReportRequest crrNow = crrs[i];
				crrNow.order = i;
				if (crrNow.guid == guid)
					currCRR = crrNow;
			}

			if (currCRR == null)
				return;

			// For example, with three items, moving up the item at index 0 gives -1 and moving
			// down the item at index 2 gives 3; both cases return without saving.
			int moveToOrder = moveUp?currCRR.order-1:currCRR.order+1;
			
			if (moveToOrder < 0 || moveToOrder>crrs.Length-1)
				return;

			//get the one i'm switching it with
			swapCRR = crrs[moveToOrder];
			swapCRR.order = currCRR.order;
			currCRR.order = moveToOrder;
			// Array.Clone is shallow, so the order values set above are on the same objects the
			// report holds. The sorted copy then replaces the report's array.
			Array.Sort(crrs);
			WorkingCustomReport.reportItems = crrs;

			StatUser.Save();
			Response.Redirect(string.Format("frmCustomReportItems.aspx?guid={0}", WorkingCustomReport.guid));
		}

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			this.AddReportImageButton.Click += new System.EventHandler(this.AddReportImageButton_Click);
			this.Load += new System.EventHandler(this.Page_Load);
		}

		/// <summary>
		/// Blocks adding once the report holds as many items as the configured limit; for example,
		/// a limit of 10 with 10 items shows the error. Otherwise it opens the item editor for this
		/// report with no item id.
		/// </summary>
		private void AddReportImageButton_Click(object sender, System.EventArgs e)
		{
			int itemsCount = WorkingCustomReport.reportItems.Length;
			if (itemsCount >= AppConfigFile.Settings.DefaultCustomReportItemLimit)
				ErrorText = string.Format(PageString("Error_ReportItemsLimitExceeded"), AppConfigFile.Settings.DefaultCustomReportItemLimit);
			else
				Response.Redirect(string.Format("frmCustomReportItem.aspx?edit=true&guid={0}", WorkingCustomReport.guid));
		}
	}
}
