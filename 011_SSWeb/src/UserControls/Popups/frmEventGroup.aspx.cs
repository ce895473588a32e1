/*
 * Popup page that creates, renames or deletes an event group, choosing the mode by whether the
 * query string carries editfolder, deletefolder or neither. OnInit fixes the mode and checks
 * access. Page_Load then sets up the rows and labels on the first request. The Save button
 * validates the name and acts on the group through EventGroupHandler. Renaming and deleting first
 * move the matching event hooks of the effective owner to the new or default group name through
 * RemapEventGroup. Every path that does not stop with a failure message ends by registering a
 * script that reloads the left bar.
 */
using System;
using System.Globalization;
using System.Web;
using System.Web.UI.WebControls;
using RalveLia.Config.Events;
using RalveLia.Data.Events;
using EvbeDex.Web;
using SSWeb.HelperClasses;

namespace SSWeb.UserControls.Popups
{
	public partial class frmEventGroup : CustomPage
	{
		/// <summary>
		/// After OnInit exactly one of these flags is true; new mode applies when neither query key
		/// is present.
		/// </summary>
		bool _newMode = true;
		bool _editMode;
		bool _deleteMode;

		/// <summary>
		/// Level of access that hooks will be added to
		/// </summary>
		public EventEntityBase.AccessLevelType LevelToAdd
		{
			get
			{
				// Starts at User, so an empty or unrecognised dropdown value, or "site" without
				// site access, falls back to User.
				var level = EventEntityBase.AccessLevelType.User;
				// System level applies only to a system admin when the parent dropdown is not
				// shown, which Page_Load arranges at the system access level.
				if (EventAccessHelper.IsSystemLevel && !ddlParent.Visible && Authentication.SystemAdminLoggedIn)
				{
					level = EventEntityBase.AccessLevelType.System;
				}
				else
				{
					// Matches the item values Page_Load adds; for example "site" without site
					// access breaks out and leaves User.
					switch (ddlParent.SelectedValue.ToLowerInvariant())
					{
						case "site":
							if (EventAccessHelper.IsSiteAccessible == false)
								break;
							level = EventEntityBase.AccessLevelType.Site;
							break;
						case "user":
							level = EventEntityBase.AccessLevelType.User;
							break;
					}
				}
				return level;
			}
		}

		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);
			// Read here so Page_Load and the save handler can both branch on these flags.
			_editMode = Request.QueryString["editfolder"] != null;
			_deleteMode = Request.QueryString["deletefolder"] != null;
			_newMode = !_editMode && !_deleteMode;
			SaveButton.Click += SaveButton_Click;
			// Callers without event access are redirected to the start page before any handler
			// runs.
			if (!EventAccessHelper.VerifyAccess())
			{
				Response.Redirect(WebPath.VirtualAppPath + "Default.aspx");
			}
		}

		public EventGroupEntity CreateEventGroup(string eventGroupName, bool isDefaultGroup)
		{
			// Saved at LevelToAdd, so the parent dropdown decides whose group this becomes.
			var eg = new EventGroupEntity {EventGroupName = eventGroupName, IsDefaultGroup = isDefaultGroup};
			eg.Save(Authentication.CurrentUser, LevelToAdd);
			return eg;
		}

		private void SaveButton_Click(object sender, EventArgs e)
		{
			if ((_editMode || _newMode))
			{
				// New and edit modes reject a name that is empty or only whitespace; delete mode
				// ignores the text box.
				if (txtFolderName.Text.Trim().Length == 0)
				{
					ResultFailure = GlobalStrings.NoBlankFolders;
					return;
				}
			}

			// The label was HTML-encoded in Page_Load, so it is decoded back before the lookup.
			var currentEventGroup = EventGroupHandler.GetByFolderName(Authentication.CurrentUser, EventAccessHelper.AccessLevel, HttpUtility.HtmlDecode(lblOldFolderName.Text));

			if (_editMode || _newMode)
			{
				// Blocks both the localized default group name and its raw "@DefaultEventGroup"
				// key, so no group can be created or renamed into the default.
				if (txtFolderName.Text == GlobalStrings.DefaultEventGroup || txtFolderName.Text == "@DefaultEventGroup")
				{
					ResultFailure = GlobalStrings.EventGroupCannotBeDefault;
					return;
				}
			}

			if (_deleteMode)
			{
				// The default group itself is never deleted; the popup still closes through the
				// reload script.
				if (!currentEventGroup.IsDefaultGroup)
				{
					// Hooks of the deleted group need a target, so the default group at the same
					// access level is fetched, or created when missing.
					var defaultEvGroup = EventGroupHandler.GetByFolderName(Authentication.CurrentUser, EventAccessHelper.AccessLevel, "@DefaultEventGroup");
					if (defaultEvGroup == null)
					{
						defaultEvGroup = new EventGroupEntity {EventGroupName = "@DefaultEventGroup", IsDefaultGroup = true};
						defaultEvGroup.Save(Authentication.CurrentUser, EventAccessHelper.AccessLevel);
					}
					// Hooks are moved to the default group's name before the old group is deleted.
					RemapEventGroup(currentEventGroup.EventGroupName, defaultEvGroup.EventGroupName);
					EventGroupHandler.Delete(Authentication.CurrentUser, EventAccessHelper.AccessLevel, currentEventGroup.GUID);
				}
			}
			else if (_editMode)
			{
				// This is an existing folder, so edit it

				if (currentEventGroup == null || currentEventGroup.IsDefaultGroup)
				{
					ResultFailure = GlobalStrings.ErrorEditDefaultEventGroup;
					return;
				}

				if (!ValidateInput())
					return;

				// Renames only when no group at this level already has the new name; otherwise
				// nothing changes and the popup still reloads.
				if (EventGroupHandler.GetByFolderName(Authentication.CurrentUser, EventAccessHelper.AccessLevel, txtFolderName.Text) == null)
				{
					// Hooks are remapped from the old name first, then the entity gets the new
					// name and is saved.
					RemapEventGroup(currentEventGroup.EventGroupName, txtFolderName.Text);
					currentEventGroup.EventGroupName = txtFolderName.Text;
					currentEventGroup.Save(Authentication.CurrentUser, EventAccessHelper.AccessLevel);
				}
			}
			else if (_newMode)
			{
				if (!ValidateInput())
					return;

				// Only save the folder if the folder doesn't exist at this level
				if (EventGroupHandler.GetByFolderName(Authentication.CurrentUser, LevelToAdd, txtFolderName.Text) == null)
				{
					CreateEventGroup(txtFolderName.Text, false);
				}
			}

			// Reached by every path that did not set ResultFailure and return.
			ClientScript.RegisterStartupScript(GetType(), "closepopup", "ReloadLeftBar();", true);
		}

		/// <summary>
		/// Handles the Page load event for the form
		/// </summary>
		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.EventGroup;
			if (!IsPostBack)
			{
				// In new mode, no edit rows
				if (_newMode)
				{
					// New mode hides the rename row. The parent dropdown always lists User and
					// lists Site only with site access, giving LevelToAdd its choices.
					RenameRow.Visible = false;

					// Hide the parent row if this is at the system access level
					if (!EventAccessHelper.IsSystemLevel)
					{
						ParentRow.Visible = true;
						ddlParent.Items.Add(new ListItem(GlobalStrings.User, "user"));
						if (EventAccessHelper.IsSiteAccessible)
							ddlParent.Items.Add(new ListItem(GlobalStrings.Site, "site"));
					}
				}
				else
				{
					if (_editMode)
					{
						// They are editing the folder
						RenameRow.Visible = true;

						// Get the save folder name and remove the @ (which is for the default events group, etc)
						var editFolderName = Request.QueryString["editfolder"];
						// Names starting with "@", such as "@DefaultEventGroup", are passed
						// through GlobalString before display.
						if (editFolderName.StartsWith("@"))
						{
							// Do the replacement of this eventgroupName, if it starts with a "@"
							editFolderName = GlobalString(editFolderName);
						}
						// Encoded for display; SaveButton_Click decodes it again to find the
						// group.
						lblOldFolderName.Text = HttpUtility.HtmlEncode(editFolderName);
						ParentRow.Visible = false;
					}
					else if (_deleteMode)
					{
						var deleteFolderName = Request.QueryString["deletefolder"];
						// Unlike edit mode, the label stores the raw name for the lookup, and only
						// the confirmation text uses the GlobalString form.
						lblOldFolderName.Text = HttpUtility.HtmlEncode(deleteFolderName);
						lblDeleteConfirm.Visible = true;
						// Delete mode hides the edit table, shows a confirmation and relabels Save
						// as OK.
						tblEdit.Visible = false;

						var oldFolderName = deleteFolderName;
						if (oldFolderName.StartsWith("@"))
						{
							// Do the replacement of this eventgroupName, if it starts with a "@"
							oldFolderName = GlobalString(deleteFolderName);
						}
						lblConfirm.Text = string.Format(GlobalStrings.EventGroupDelete, HttpUtility.HtmlEncode(oldFolderName));
						SaveButton.ResourceIDGlobal = "@OK";
					}
				}
			}
		}

		/// <summary>
		/// Effective owner for event groups
		/// </summary>
		public string EffectiveOwner
		{
			get
			{
				// Owner key that RemapEventGroup uses to pick hooks: the user name at user level,
				// the site ID as text at site level, and the empty string at system level.
				var retn = string.Empty;
				switch (EventAccessHelper.AccessLevel)
				{
					case EventEntityBase.AccessLevelType.User:
						retn = Authentication.CurrentUser.UserName;
						break;
					case EventEntityBase.AccessLevelType.Site:
						retn = Authentication.CurrentUser.SiteID.ToString();
						break;
					case EventEntityBase.AccessLevelType.System:
						break;
				}
				return retn;
			}
		}

		private bool ValidateInput()
		{
			var errorMessage = string.Empty;
			// Only '<' and '>' are rejected; for example "a<b" fails with a message naming these
			// characters.
			var compSeps = "<>".ToCharArray();

			if (txtFolderName.Text.IndexOfAny(compSeps) != -1)
				errorMessage = string.Format(GlobalStrings.SaveFolder_ErrorInvalidCharacters, "<>");

			if (!string.IsNullOrEmpty(errorMessage))
			{
				ResultFailure = errorMessage;
				return false;
			}

			return true;
		}

		public void RemapEventGroup(string oldName, string newName)
		{
			// Only hooks of the effective owner are checked, and group names compare
			// case-insensitively, so "Alerts" matches "alerts".
			foreach (var eventHook in EventRoot.GetEventHooksByOwner(EffectiveOwner))
			{
				if (string.Compare(eventHook.EventGroup, oldName, true, CultureInfo.InvariantCulture) == 0)
				{
					// Each matching hook is removed and added again with the new group name, which
					// is how the change reaches EventRoot.
					EventRoot.RemoveEventHook(eventHook.Guid);
					eventHook.EventGroup = newName;
					EventRoot.AddEventHook(eventHook);
				}
			}
		}
	}
}
