/*
 * Edits or adds a named filter set for the current user, keeping its include and exclude filters
 * in one string array. When an edit guid is passed, first load fills the name, the two filter
 * boxes and the default check from that set. Save writes the boxes back into the set, creating and
 * appending a new set when there is none. It then updates the user's default filter set and saves
 * the user.
 */
#region Using Directives

using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses;
using System;
using System.Linq;
using System.Web.UI;
using EvbeDex.Web.Controls;
using EvbeDex.HyperControls;

#endregion

namespace SSWeb.Client.Popups
{
	public class frmFilterSet : HelperClasses.CustomPage
	{
		#region Controls

		protected UpdatePanel UpdatePanel1;
		protected ButtonBarIcon btnCancel;
		protected ButtonBarIcon btnSave;
		protected UpdatePanel UpdatePanel2;
		protected SettingsContainer tblFilterSet;
		protected TextSetting txtName;
		protected MultiLineTextSetting txtFiltersInclude;
		protected MultiLineTextSetting txtFiltersExclude;
		protected SettingsContainer SettingsContainer1;
		protected CheckBoxSetting chkSetAsDefault;

		#endregion

		#region Properties

		/// <summary>
		/// The "edit" guid; add mode is simply the absence of this value, and WorkingFilterSet is
		/// looked up from it once per request.
		/// </summary>
		private string PassedFilterSetGuid => Request.QueryString["edit"];

		private bool EditMode => PassedFilterSetGuid.HasValue();

		private bool AddMode => !EditMode;

		#region WorkingFilterSet

		private FilterSet _workingFilterSet;
		private FilterSet WorkingFilterSet => _workingFilterSet ?? (_workingFilterSet = GetFilterSet(PassedFilterSetGuid));

		#endregion

		#endregion

		#region Form events

		protected override void OnInit(EventArgs e)
		{
			btnSave.Click += btnSave_Click;
			Load += Page_Load;
			base.OnInit(e);
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.FilterSet;

			if (!IsPostBack)
			{
				txtName.Focus();

				if (EditMode)
				{
					LoadFilterSet();
				}
			}
		}

		private void LoadFilterSet()
		{
			if (WorkingFilterSet == null)
				return;

			txtName.Text = WorkingFilterSet.name;

			// Blank entries and two fixed identifiers are kept out of the boxes; the rest is
			// sorted before it is split.
			var allFiltersArray = WorkingFilterSet.filters
				.Where(p => p.HasValueTrimmed()
				            && (!p.EqualsInvariant("49DF74070B8A4afc9BDEDFF2A48E5451") && !p.EqualsInvariant("21C077A7A4A14016825A775187E5D0D0"))).OrderBy(p => p).ToArray();

			// Entries stored with a leading "!" are includes and are shown without it; a lone "!"
			// is dropped.
			var includeArray = allFiltersArray.Where(p => p.StartsWith("!") && p.Length >= 2).Select(p => p.Substring(1)).ToArray();
			var excludeArray = allFiltersArray.Where(p => !p.StartsWith("!")).ToArray();

			txtFiltersInclude.Text = includeArray.Join("\r\n");
			txtFiltersExclude.Text = excludeArray.Join("\r\n");

			chkSetAsDefault.Checked = CurrentUser.DefaultFilterSetGuid == WorkingFilterSet.guid;
		}

		private void btnSave_Click(object sender, EventArgs e)
		{
			if (!ValidateSettingsAndResize())
				return;

			var workingFilterSet = WorkingFilterSet;
			if (AddMode || workingFilterSet == null)
			{
				// The new guid is 32 hex digits with the hyphens removed; the user's array is
				// replaced by a copy with the new set appended.
				workingFilterSet = new FilterSet { guid = Guid.NewGuid().ToString().Replace("-", "") };
				var filterSetList = new System.Collections.Generic.List<FilterSet>(CurrentUser.filterSets);
				filterSetList.Add(workingFilterSet);
				CurrentUser.filterSets = filterSetList.ToArray();
			}

			workingFilterSet.name = txtName.Text.Trim();

			// Includes are stored sorted and prefixed with "!", with the sorted excludes after
			// them. For example, include lines "b","a" and exclude "c" give ["!a","!b","c"]; blank
			// lines are dropped.
			var filters = txtFiltersInclude.Text.SplitAndTrim(StringSplitOptions.RemoveEmptyEntries, new[] { '\r', '\n' }).OrderBy(p => p).Select(f => "!" + f).ToList();
			filters.AddRange(txtFiltersExclude.Text.SplitAndTrim(StringSplitOptions.RemoveEmptyEntries, new[] { '\r', '\n' }).OrderBy(p => p));
			workingFilterSet.filters = filters.ToArray();

			// Unchecking clears the user's default only when it pointed at this set, so another
			// set's default is left alone.
			if (chkSetAsDefault.Checked)
			{
				CurrentUser.DefaultFilterSetGuid = workingFilterSet.guid;
			}
			else if (CurrentUser.DefaultFilterSetGuid == workingFilterSet.guid)
			{
				CurrentUser.DefaultFilterSetGuid = "";
			}

			CurrentUser.Save();

			ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ClosePopup();", true);
		}

		#endregion
	}
}
