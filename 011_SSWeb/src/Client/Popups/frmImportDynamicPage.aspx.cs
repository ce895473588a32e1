/*
 * Adds or edits a dynamic page entry made of a page match text, a match option and a list of query
 * string variable names. Entries live in a session list keyed by the UniqueID query value and
 * seeded from site settings on first access. A passed guid picks the entry to edit. Save rejects
 * variables that contain '=', then either appends a new entry with a fresh guid or overwrites the
 * edited one, and closes the popup through client script.
 */
#region Using Directives

using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Web.Controls;
using EvbeDex.HyperControls;
using EvbeDex.Common.Utilities.Text;

#endregion

namespace SSWeb.Client.Popups
{
	public class frmImportDynamicPage : HelperClasses.CustomPage
	{
		#region Controls

		protected UpdatePanel UpdatePanel2;
		protected ButtonBarIcon btnCancel;
		protected ButtonBarIcon btnSave;
		protected UpdatePanel UP1;
		protected SettingsContainer SettingsContainer1;
		protected DropDownSetting lstMatchOption;
		protected TextSetting txtPage;
		protected SettingsContainer SettingsContainer2;
		protected MultiLineTextSetting txtQueryStringVariables;

		#endregion

		public string UniqueInstanceID => Request.QueryString["UniqueID"];

		private string PassedGuid => Request.QueryString["guid"] ?? "";

		private bool IsAddMode => !PassedGuid.HasValue();

		#region EditDynamicPage

		/// <summary>
		/// Searched again on every read; null when no entry has the passed guid.
		/// </summary>
		private DynamicPage EditDynamicPage =>
			(from f in DynamicPages
			 where f.guid == PassedGuid
			 select f).FirstOrDefault();

		#endregion

		#region DynamicPages

		private List<DynamicPage> DynamicPages
		{
			get
			{
				// The key includes UniqueID, so popups opened with different ids keep separate
				// lists within one session. Later reads return the stored list, so the Add and the
				// edits in Save change that stored list.
				var pages = Session[UniqueInstanceID + "_DynamicPages"] as List<DynamicPage>;
				if (pages == null)
				{
					pages = SiteSettings.dynamicPageList;
					Session[UniqueInstanceID + "_DynamicPages"] = pages;
				}

				return pages;
			}
		}

		#endregion

		protected override void OnInit(EventArgs e)
		{
			// Filled on every request in OnInit, before the base call, so the items exist whenever
			// the selected value is restored on postback.
			lstMatchOption.Items.Clear();
			lstMatchOption.Items.Add(GlobalStrings.StringMatch_Exact, TextMatchOptions.ExactMatch.ToString());
			lstMatchOption.Items.Add(GlobalStrings.StringMatch_Contains, TextMatchOptions.ContainsMatch.ToString());
			lstMatchOption.Items.Add(GlobalStrings.StringMatch_StartsWith, TextMatchOptions.StartsWithMatch.ToString());
			lstMatchOption.Items.Add(GlobalStrings.StringMatch_EndsWith, TextMatchOptions.EndsWithMatch.ToString());
			
			btnSave.Click += btnSave_Click;
			Load += Page_Load;
			base.OnInit(e);
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.QueryVariable;

			if (!IsPostBack)
			{
				SetValues();
			}
		}

		private void SetValues()
		{
			if (IsAddMode)
				return;

			// In edit mode a guid that matches no page gives a null here; the fields then stay empty.
			if (EditDynamicPage == null)
				return;
			txtPage.Text = EditDynamicPage.pageMatchText;
			// Stored names are shown one per line, which is how SetDynamicPageSettings splits them
			// when saving.
			txtQueryStringVariables.Text = EditDynamicPage.queryStringVariables.Join("\r\n");
			lstMatchOption.DropDownList.SelectValue(EditDynamicPage.matchOption.ToString());
		
		}

		private void btnSave_Click(object sender, EventArgs e)
		{
			if (!ValidateSettingsAndResize())
				return;

			string errorText;
			if (!Save(out errorText))
			{
				ResultFailure = errorText;
				return;
			}

			ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ClosePopup();", true);
		}

		private bool Save(out string errorText)
		{
			try
			{
				// Only variable names are accepted, so any '=', as in "id=5", fails the whole
				// save.
				if (txtQueryStringVariables.Text.Trim().Contains('='))
				{
					errorText = GlobalStrings.QueryVariableWarning;
					return false;
				}

				if (IsAddMode)
				{
					var dynamicPage = new DynamicPage {guid = Guid.NewGuid().ToString("N")};
					SetDynamicPageSettings(dynamicPage);
					DynamicPages.Add(dynamicPage);
				}
				else
				{
					// If the guid matches no entry, the null argument throws in
					// SetDynamicPageSettings and the exception's message is returned as the error
					// text.
					SetDynamicPageSettings(EditDynamicPage);
				}
			}
			catch (Exception ex)
			{
				errorText = ex.Message;
				return false;
			}

			errorText = "";
			return true;
		}

		private void SetDynamicPageSettings(DynamicPage dynamicPage)
		{
			try
			{
				// An unparsable selection is ignored, and the entry keeps whatever match option it
				// already had.
				dynamicPage.matchOption = (TextMatchOptions)Enum.Parse(typeof(TextMatchOptions), lstMatchOption.SelectedValue);
			}
			catch { }

			dynamicPage.pageMatchText = txtPage.Text.Trim();

			var queryStringVariables = new List<string>();
			// Windows line breaks are normalised, then each line is trimmed and blank ones
			// skipped; e.g. "a\r\n\r\n b " gives ["a","b"].
			var queryStrings = txtQueryStringVariables.Text.Trim().Replace("\r\n", "\n").Split('\n');
			foreach (var queryString in queryStrings)
			{
				var qString = queryString.Trim();
				if(qString.HasValue()){ queryStringVariables.Add(qString);}
			}
			dynamicPage.queryStringVariables = queryStringVariables.ToArray();
		}
	}
}
