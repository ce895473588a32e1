/*
 * Popup page that lets the user choose which grid columns are visible and in what order; only the
 * sites grid, chosen by type=sites in the query string, is handled. The column list lives in
 * ViewState behind CurrentColumns and is loaded from the application settings on first use. Each
 * action first copies the checkbox states from the posted form into that list with
 * SaveSelectedColumns, then reorders or resets it, and GenerateGrid rebinds it sorted by
 * SortOrder. OK writes the list back to the settings and closes the popup, while Cancel closes
 * without saving.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses.GridData;
using GridColumnConfig = SSWeb.HelperClasses.GridData.GridColumnConfig;
using GridColumnFactory = SSWeb.HelperClasses.GridData.GridColumnFactory;
using WebPath = EvbeDex.Web.WebPath;

namespace SSWeb.UserControls.Popups
{
	public partial class frmGridSetup : HelperClasses.CustomPage
	{
		#region Public Properties
		/// <summary>
		/// Holds the user selected columns to be used in subsequent postbacks
		/// </summary>
		public List<GridColumnConfig> CurrentColumns
		{
			get
			{
				// An empty saved list counts as not loaded, so it is rebuilt from the settings.
				var savedColumns = ViewState["CurrentColumns"];
				var columns = new List<GridColumnConfig>();

				if (savedColumns != null)
					columns = (List<GridColumnConfig>)savedColumns;

				if (columns.Count > 0)
					return columns;

				var setupMode = SetupMode;
				switch (setupMode)
				{
					case SetupType.Sites:
						columns = GridColumnFactory.GridColumnFactory.Sites.GetAll(RalveLia.Config.AppConfigFile.Settings);
						// For any edition other than the default value, the first ServerName
						// column is dropped; the break leaves the loop right after Remove, before
						// the enumerator is used again.
						if (SSWeb.HelperClasses.Licensing.LicensingHelper.Edition != default(EvbeDex.Common.Licensing.Models.EditionType))
						{
							//Remove the server name column for sites
							foreach (var item in columns)
							{
								if (GridColumnFactory.GridColumnFactory.Sites.DataFieldLookup(item.ID) == "ServerName")
								{
									columns.Remove(item);
									break;
								}
							}
						}
						break;
				}

				// In unknown mode an empty list is stored here, which the next read treats as not
				// loaded.
				ViewState["CurrentColumns"] = columns;
				return columns;
			}
			set
			{
				ViewState["CurrentColumns"] = value;
			}
		}

		public SetupType SetupMode
		{
			get
			{
				SetupType mode = SetupType.Unknown;
				// A missing type gives Unknown; the value is lowercased first, so "Sites" also
				// works.
				var typeName = (Request.QueryString["type"] ?? string.Empty).ToLowerInvariant();
				if (typeName == "sites") mode = SetupType.Sites;
				return mode;
			}
		}
		#endregion

		#region Events
		protected override void OnInit(EventArgs e)
		{
			// Clicks on the up and down arrows in the grid come back through these events with the
			// row ID.
			HyperGrid1.OnMoveItemUp += new HyperGrid.MoveItemUp(HyperGrid1_OnMoveItemUp);
			HyperGrid1.OnMoveItemDown += new HyperGrid.MoveItemDown(HyperGrid1_OnMoveItemDown);

			btnOK.Click += btnOK_Click;
			btnDefaults.Click += btnDefaults_Click;
			btnCancel.Click += btnCancel_Click;

			base.OnInit(e);
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			Title = HelperClasses.GlobalStrings.VisibleFields;

			if (!IsPostBack)
				GenerateGrid();
		}

		protected void btnCancel_Click(object sender, EventArgs e)
		{
			ScriptManager.RegisterStartupScript(Page, GetType(), "CloseWindow", "ClosePopup();", true);
		}

		/// <summary>
		/// Gets the selected columns and forces a recalc
		/// </summary>
		protected void btnOK_Click(object sender, EventArgs e)
		{
			// Checkbox state is read first, so the count below sees what was posted.
			SaveSelectedColumns();

			// At least one column must stay selected; otherwise an error shows and the grid is
			// redrawn with the posted choices.
			if (CurrentColumns.Count(p => p.Selected) == 0)
			{
				ResultFailure = HelperClasses.GlobalStrings.ErrorGridSetup;
				GenerateGrid();
				return;
			}

			var setupMode = SetupMode;
			switch (setupMode)
			{
				case SetupType.Sites:
					// Only sites mode saves; in Unknown mode the popup closes without writing
					// anything.
					GridColumnFactory.GridColumnFactory.Sites.SetAll(CurrentColumns, RalveLia.Config.AppConfigFile.Settings);
					break;
			}

			ScriptManager.RegisterStartupScript(Page, GetType(), "CloseWindow", "ClosePopup();", true);
		}

		protected void btnDefaults_Click(object sender, EventArgs e)
		{
			var setupMode = SetupMode;
			switch (setupMode)
			{
				case SetupType.Sites:
					// Defaults replace the current list and discard the posted ticks and order.
					// The ServerName column is dropped by the same edition rule as in the getter.
					// Each read returns the list just stored in ViewState, so Remove changes the
					// saved list.
					CurrentColumns =
						new List<GridColumnConfig>(GridColumnFactory.GridColumnFactory.Sites.DefaultColumns.Values);

					if (SSWeb.HelperClasses.Licensing.LicensingHelper.Edition != default(EvbeDex.Common.Licensing.Models.EditionType))
					{
						//Remove the server name column for sites
						foreach (var item in CurrentColumns)
						{
							if (GridColumnFactory.GridColumnFactory.Sites.DataFieldLookup(item.ID) == "ServerName")
							{
								CurrentColumns.Remove(item);
								break;
							}
						}
					}
					break;
			}

			GenerateGrid();
		}

		/// <summary>
		/// Save the currently selected columns
		/// </summary>
		public void SaveSelectedColumns()
		{
			// Save off selected columns
			var columns = new List<GridColumnConfig>();
			foreach (var item in CurrentColumns)
			{
				// Browsers post a checkbox only when it is ticked, so column ID 4 counts as
				// selected only if chk_column_4 is in the form.
				item.Selected = Request.Form[string.Format("chk_column_{0}", item.ID)] != null;
				columns.Add(item);
			}

			CurrentColumns = columns;
		}
		#endregion

		#region Hyper Grid
		/// <summary>
		/// Move a grid item up
		/// </summary>
		protected void HyperGrid1_OnMoveItemUp(object id)
		{
			int intId;
			// The grid passes the ID as a string; a value that is not an integer skips the move,
			// but the grid is still redrawn.
			if (int.TryParse((string)id, out intId))
				MoveItemInList(MoveType.MoveUp, intId);
			GenerateGrid();
		}

		/// <summary>
		/// Move a grid item down
		/// </summary>
		protected void HyperGrid1_OnMoveItemDown(object id)
		{
			int intId;
			if (int.TryParse((string)id, out intId))
				MoveItemInList(MoveType.MoveDown, intId);
			GenerateGrid();
		}

		/// <summary>
		/// Moves an item in the sort list
		/// </summary>
		public void MoveItemInList(MoveType type, int id)
		{
			// Keeps the user's ticks, which the rebind in GenerateGrid would otherwise lose.
			SaveSelectedColumns();

			var cols = CurrentColumns;
			// The ID must belong to a column, since First throws when nothing matches.
			var colToMove = cols.First(p => p.ID == id);

			switch (type)
			{
				case MoveType.MoveUp:
					// Swaps sort orders with the neighbour: moving up the column at 3 sets the
					// column at 2 to 3 and the moved column to 2; moving down mirrors this.
					foreach (var col in cols.Where(t => t.SortOrder == colToMove.SortOrder - 1))
						col.SortOrder += 1;
					foreach (var col in cols.Where(t => t.ID == id))
						col.SortOrder -= 1;
					break;
				case MoveType.MoveDown:
					foreach (var col in cols.Where(t => t.SortOrder == colToMove.SortOrder + 1))
						col.SortOrder -= 1;
					foreach (var col in cols.Where(t => t.ID == id))
						col.SortOrder += 1;
					break;
			}

			CurrentColumns = cols;
		}

		/// <summary>
		/// Generate the grid from the user selected columns
		/// </summary>
		public void GenerateGrid()
		{
			// Set up the grid
			HyperGrid1.UseAutoSelect = false;
			HyperGrid1.UseAutoFocus = false;
			HyperGrid1.IsStaticGrid = true;
			HyperGrid1.CssClass += " static";

			// Three columns: a selection column whose header checkbox calls ToggleCheckboxes, an
			// order column whose up and down images target lnkRefreshGrid to post back, and the
			// column name.
			HyperGrid1.Columns = new List<HGDataColumn>
                                 {
                                     new HGDataColumn("SelectedCheckbox",
                                                      "<input type=\"checkbox\" ID=\"chkallcolumn\" name=\"chkallcolumn\" onclick=\"ToggleCheckboxes();\"></input>")
                                     {
                                         CssClass = "CheckBoxColumn"
                                     },
                                     new HGSortColumn("ID", HelperClasses.GlobalStrings.Order)
                                     {
                                         CssClass = "SmallImage",
                                         UpImageUrl = string.Format("{0}{1}/Images/Misc/Up.gif", WebPath.VirtualSkinPath, Page.Theme),
                                         DownImageUrl = string.Format("{0}{1}/Images/Misc/Down.gif", WebPath.VirtualSkinPath, Page.Theme),
                                         TargetClientID = lnkRefreshGrid.ClientID,
                                         DashOnEmpty = true
                                     },
                                     new HGDataColumn("Name", HelperClasses.GlobalStrings.Name)
                                 };

			// Rows are bound in SortOrder order, so the display follows the last move.
			HyperGrid1.QuickBind(CurrentColumns.OrderBy(p => p.SortOrder).ToArray());
		}

		/// <summary>
		/// Move Type
		/// </summary>
		public enum MoveType
		{
			MoveUp,
			MoveDown
		}

		/// <summary>
		/// Setup Type
		/// </summary>
		public enum SetupType
		{
			/// <summary>
			/// Unknown covers every type value other than sites.
			/// </summary>
			Unknown,
			Sites
		}
		#endregion
	}
}
