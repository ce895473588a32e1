/*
 * Adds or edits a named filter set for the signed-in user. The "edit" query value both turns on
 * edit mode and carries the guid of the set to edit. On first load in edit mode, the form shows
 * the set's name, its filters one per line, and whether it is the user's default. Save checks the
 * inputs and then either updates the set or appends a new one with a fresh guid. It then adjusts
 * the default, saves the user record and returns to the filter set list.
 */
namespace SSWeb.Client
{
	using System;
	using System.Collections;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using SSWeb.HelperClasses;
	using System.Text;
	using RalveLia.Config;

	public class frmFilterSet : CustomPage
	{
		protected EvbeDex.Web.Controls.CustomPageTitle Custompagetitle2;
		protected SSWeb.Skins._controls.SkinTextImageButton SaveButton;
		protected SSWeb.Skins._controls.SkinTextImageButton CancelTextImageButton;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel2;
		protected System.Web.UI.WebControls.TextBox txtName;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel1;
		protected System.Web.UI.HtmlControls.HtmlTable reportItemTable;
		protected EvbeDex.Web.Controls.AutoCheckbox chkSetAsDefault;
		protected System.Web.UI.WebControls.TextBox txtFilters;

		private bool editMode = false;
		private bool editModeDetermined = false;
		private RalveLia.Config.FilterSet workingFilterSet = null;
		private RalveLia.Config.ConfigUser statUser = null;

		public frmFilterSet() 
		{
			SkinPart = "Standard";
		}

		#region Properties
		/// <summary>
		/// Decided once per request by whether "edit" is present; editModeDetermined caches the
		/// answer so later reads skip the query lookup.
		/// </summary>
		private bool EditMode
		{
			get 
			{ 
				if (!editModeDetermined)
				{
					if (Request.QueryString["edit"] != null)
						editMode = true;
					else
						editMode = false;
				
					editModeDetermined = true;
				}
				return editMode;
			}
		}

		private bool AddMode { get { return !EditMode;} }

		private RalveLia.Config.FilterSet WorkingFilterSet
		{
			get 
			{
				// An "edit" value that matches no set leaves this null, and the search runs again
				// on the next access.
				if (workingFilterSet == null)
					workingFilterSet = GetFilterSet(Request.QueryString["edit"]);
				return workingFilterSet; 
			}
		}
		private RalveLia.Config.FilterSet GetFilterSet(string guid)
		{
			RalveLia.Config.FilterSet[] fs = (RalveLia.Config.FilterSet[])StatUser.filterSets.Clone();
			foreach (RalveLia.Config.FilterSet f in fs)
			{
				if (f.guid == guid)
					return f;
			}
			return null;
		}
		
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
		#endregion


		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!IsPostBack)
			{
				if (EditMode)
				{
					txtName.Text = WorkingFilterSet.name;
					StringBuilder sb = new StringBuilder();
					foreach (string filter in WorkingFilterSet.filters)
					{
						sb.AppendFormat("{0}\r\n",filter);
					}
					txtFilters.Text = sb.ToString();
					// The box is ticked only when this set's guid is the user's default filter set
					// guid.
					chkSetAsDefault.Checked = StatUser.DefaultFilterSetGuid == WorkingFilterSet.guid;
				}
			}
		}

		#region OnInit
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
			this.SaveButton.Click += new System.EventHandler(this.SaveButton_Click);
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion


		#region Event Handlers
		/// <summary>
		/// The name is checked before the filters, so only the first problem is reported.
		/// Whitespace-only input counts as empty.
		/// </summary>
		private bool CheckInput()
		{
			if (txtName.Text.Trim().Length  == 0)
			{
				ErrorText = PageString("ERROR_EmptyName");
				return false;
			}
			else if (txtFilters.Text.Trim().Length  == 0)
			{
				ErrorText = PageString("ERROR_EmptyFilters");
				return false;
			}
			else
				return true;
		}

		private void SaveButton_Click(object sender, System.EventArgs e)
		{
			if (!CheckInput()) return;

			// The set being edited came from a shallow copy of filterSets, so it is the same
			// object the user record holds, and the change is saved with it.
			if (EditMode)
			{
				WorkingFilterSet.name = txtName.Text.Trim();
				WorkingFilterSet.filters = ExtractFilters();
				
				if(chkSetAsDefault.Checked)
					StatUser.DefaultFilterSetGuid = WorkingFilterSet.guid;
				else if (StatUser.DefaultFilterSetGuid == WorkingFilterSet.guid)
					StatUser.DefaultFilterSetGuid = "";
			}
			else
			{
				ArrayList fss = new ArrayList(StatUser.filterSets);
				RalveLia.Config.FilterSet fs = new RalveLia.Config.FilterSet();
				// The new guid is the 32 hex digits without hyphens.
				fs.guid = System.Guid.NewGuid().ToString().Replace("-","");
				fs.name = txtName.Text.Trim();
				fs.filters = ExtractFilters();
				fss.Add(fs);

				StatUser.filterSets = (RalveLia.Config.FilterSet[])fss.ToArray(typeof(RalveLia.Config.FilterSet));

				if(chkSetAsDefault.Checked)
					StatUser.DefaultFilterSetGuid = fs.guid;
			}

			StatUser.Save();
			
			Response.Redirect("frmFilterSets.aspx");
		}

		private string[] ExtractFilters()
		{
			// CRLF is turned into LF before splitting; each line is trimmed and blank lines are
			// dropped. For example, " a \r\n\r\nb" gives "a" and "b".
			string txt = txtFilters.Text.Trim().Replace("\r\n","\n");
			string[] lines = txt.Split( '\n' );
			System.Collections.ArrayList aryLines = new System.Collections.ArrayList();
			foreach(string line in lines)
				if(line.Trim().Length > 0)
					aryLines.Add(line.Trim());
			return (string[])aryLines.ToArray(typeof(string));
		}
		#endregion

	}
}
