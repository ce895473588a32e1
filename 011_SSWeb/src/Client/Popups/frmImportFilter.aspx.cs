/*
 * Runs a popup that adds or edits one import filter in a filter list kept in the session under the
 * caller's UniqueID. On first load, the filter named by the guid query value is mapped back to a
 * dropdown code such as "IN-DIR", and its value goes into the matching text box. UpdateVisibility
 * then shows only that box. On save, input is validated and normalized, and the dropdown code is
 * split at '-': the suffix picks the filter class and type, and the prefix picks the match
 * behavior. A new filter gets a fresh guid and is appended to the session list, while an edit
 * changes the found filter in place; the popup then closes through client script.
 */
using System;
using System.Linq;
using System.Web.UI.WebControls;

namespace SSWeb.Client.Popups
{
    public partial class frmImportFilter : HelperClasses.CustomPage
    {
        /// <summary>
        /// Prefix of the session key, read from the query string, so pages opened with different
        /// UniqueID values keep separate filter lists.
        /// </summary>
        public string UniqueInstanceID => Request.QueryString["UniqueID"];

        /// <summary>
        /// A missing guid falls back to an empty string.
        /// </summary>
        private string ImportFilterGuid => Request.QueryString["guid"] ?? "";

        /// <summary>
        /// Add mode is decided by the query string alone; SetFields and Save also treat a guid that
        /// matches no filter as an add.
        /// </summary>
        private bool IsAddMode => !ImportFilterGuid.HasValue();

        /// <summary>
        /// Searched afresh on every access by exact, case-sensitive guid comparison; null when no
        /// filter matches.
        /// </summary>
        private RalveLia.Config.ImportFilters.ImportFilterBase EditImportFilter => ImportFilters.FirstOrDefault(f => f.guid == ImportFilterGuid);

        private System.Collections.Generic.List<RalveLia.Config.ImportFilters.ImportFilterBase> ImportFilters
        {
            get
            {
                // On first access the session slot is filled from SiteSettings.importFilterList;
                // later requests return the session value, so filters added by Save stay there
                // across postbacks.
                var importFilterSession = Session[UniqueInstanceID + "_ImportFilters"] as System.Collections.Generic.List<RalveLia.Config.ImportFilters.ImportFilterBase>;
                if (importFilterSession != null) return importFilterSession;
                importFilterSession = SiteSettings.importFilterList;
                Session[UniqueInstanceID + "_ImportFilters"] = importFilterSession;
                return importFilterSession;
            }
        }

        protected override void OnInit(EventArgs e)
        {
            // Items are rebuilt on every request. Each value is an IN or EX prefix, a hyphen and a
            // kind suffix, which FillSettings and CreateNewFilterItem read after splitting:
            // "EX-IPR" gives "EX" and "IPR".
            lstType.Items.Clear();
            lstType.Items.Add(HelperClasses.Strings.Client.Popups.frmImportFilter.ExcludeIPAddress, "EX-IP");
            lstType.Items.Add(HelperClasses.Strings.Client.Popups.frmImportFilter.ExcludeIPRange, "EX-IPR");
            lstType.Items.Add(HelperClasses.Strings.Client.Popups.frmImportFilter.ExcludeFile, "EX-FILE");
            lstType.Items.Add(HelperClasses.Strings.Client.Popups.frmImportFilter.ExcludeRequestUri, "EX-URI");
            lstType.Items.Add(HelperClasses.Strings.Client.Popups.frmImportFilter.ExcludeDirectoryAndChildren, "EX-DIR");
            lstType.Items.Add(HelperClasses.Strings.Client.Popups.frmImportFilter.IncludeDirectoryOthersAreIgnored, "IN-DIR");
            lstType.Items.Add(HelperClasses.Strings.Client.Popups.frmImportFilter.ExcludeHostHeader, "EX-HH");
            lstType.Items.Add(HelperClasses.Strings.Client.Popups.frmImportFilter.IncludeHostHeader, "IN-HH");

            Load += (Page_Load);
            // Changing the type on postback re-runs UpdateVisibility so the matching input box
            // appears.
            lstType.SelectedIndexChanged += (lstType_SelectedIndexChanged);
            btnSave.Click += (btnSave_Click);

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = HelperClasses.GlobalStrings.LogProcessingRule;

            // Fields are filled only on the first request; on postbacks the controls keep the
            // user's edits from view state.
            if (IsPostBack) return;
            SetFields();
            UpdateVisibility();
        }

        private void SetFields()
        {
            // There is nothing to prefill in add mode or when the guid matches no filter, so the
            // dropdown keeps its default.
            if (IsAddMode || EditImportFilter == null) return;
            // The title set in Page_Load is replaced only when an existing filter is being edited.
            Title = HelperClasses.GlobalStrings.ImportFilter;

            switch (EditImportFilter.type)
            {
                case RalveLia.Config.ImportFilters.ImportFilterType.Exact:
                    lstType.DropDownList.SelectValue("EX-FILE");
                    txtPathAndFileName.Text = EditImportFilter.filterValue;
                    break;
                case RalveLia.Config.ImportFilters.ImportFilterType.Directory:
                    // Directory and host header filters use one type for both directions; only
                    // InclusiveMatchingOnly selects the IN- entry, and any other behavior shows as
                    // EX-.
                    var excludeInclude = EditImportFilter.matchBehavior == RalveLia.Config.ImportFilters.ImportFilterMatchBehaviorType.InclusiveMatchingOnly ? "IN-DIR" : "EX-DIR";
                    lstType.DropDownList.SelectValue(excludeInclude);
                    txtDirectory.Text = EditImportFilter.filterValue;
                    break;
                case RalveLia.Config.ImportFilters.ImportFilterType.HostHeader:
                    var excludeIncludeHostHeader = EditImportFilter.matchBehavior == RalveLia.Config.ImportFilters.ImportFilterMatchBehaviorType.InclusiveMatchingOnly ? "IN-HH" : "EX-HH";
                    lstType.DropDownList.SelectValue(excludeIncludeHostHeader);
                    txtHostHeader.Text = EditImportFilter.filterValue;
                    break;
                case RalveLia.Config.ImportFilters.ImportFilterType.IPAddress:
                    var ipAddressValue = EditImportFilter.filterValue.Split('-');
                    if (ipAddressValue.Length == 1)
                    {
                        lstType.DropDownList.SelectValue("EX-IP");
                        txtIPAddress.Text = EditImportFilter.filterValue;
                    }
                    else
                    {
                        lstType.DropDownList.SelectValue("EX-IPR");
                        txtIpRange.Text = ipAddressValue[0].Trim();
                        txtIpRange.Text2 = ipAddressValue[1].Trim();
                    }
                    break;
                case RalveLia.Config.ImportFilters.ImportFilterType.RequestUri:
                    lstType.DropDownList.SelectValue("EX-URI");
                    txtRequestUri.Text = EditImportFilter.filterValue;
                    break;
            }
        }

        private void lstType_SelectedIndexChanged(object sender, EventArgs e)
        {
            UpdateVisibility();
        }

        /// <summary>
        /// Maps the kind suffix of a dropdown value to a new, empty filter object. "IP" and "IPR"
        /// share the IP filter class and differ only in filterValue, and an unknown suffix gives
        /// null. FillSettings also calls this just to read a class's default matchBehavior.
        /// </summary>
        private RalveLia.Config.ImportFilters.ImportFilterBase CreateNewFilterItem(string typeStr)
        {
            switch (typeStr.Trim())
            {
                case "IP":
                    return new RalveLia.Config.ImportFilters.IpImportFilter();
                case "IPR":
                    return new RalveLia.Config.ImportFilters.IpImportFilter();
                case "HH":
                    return new RalveLia.Config.ImportFilters.HostHeaderImportFilter();
                case "FILE":
                    return new RalveLia.Config.ImportFilters.FileImportFilter();
                case "DIR":
                    return new RalveLia.Config.ImportFilters.DirectoryImportFilter();
                case "URI":
                    return new RalveLia.Config.ImportFilters.RequestUriImportFilter();
                default:
                    return null;
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // Both checks must pass before anything is stored; a failing ValidateInput has already
            // set ResultFailure.
            if (!ValidateSettingsAndResize()) return;
            if (!ValidateInput()) return;

            Save();

            // Close popup
            System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ClosePopup();", true);
        }

        private void UpdateVisibility()
        {
            // Every box is hidden first, so a known selection shows exactly one box and an
            // unmatched value shows none.
            txtIPAddress.Visible = false;
            txtIpRange.Visible = false;
            txtDirectory.Visible = false;
            txtHostHeader.Visible = false;
            txtPathAndFileName.Visible = false;
            txtRequestUri.Visible = false;

            switch (lstType.SelectedValue)
            {
                case "EX-IP":
                    txtIPAddress.Visible = true;
                    break;
                case "EX-IPR":
                    txtIpRange.Visible = true;
                    break;
                case "EX-FILE":
                    txtPathAndFileName.Visible = true;
                    break;
                case "EX-DIR":
                    txtDirectory.Visible = true;
                    break;
                // IN-DIR and IN-HH reuse the same boxes as their EX- counterparts.
                case "IN-DIR":
                    txtDirectory.Visible = true;
                    break;
                case "EX-HH":
                    txtHostHeader.Visible = true;
                    break;
                case "IN-HH":
                    txtHostHeader.Visible = true;
                    break;
                case "EX-URI":
                    txtRequestUri.Visible = true;
                    break;
            }
        }

        private void Save()
        {
            if (IsAddMode || EditImportFilter == null)
            {
                // For example, "IN-HH" yields the suffix "HH" and a new host header filter.
                var typeStrings = lstType.SelectedValue.Split('-');
                var importFilter = CreateNewFilterItem(typeStrings[1]);

                // The "N" format gives 32 hex digits with no hyphens, the form that
                // EditImportFilter compares against the guid query value.
                importFilter.guid = Guid.NewGuid().ToString("N");
                FillSettings(importFilter);
                // Appending to the session list is the only store made here; the edit branch needs
                // no add because it changes the found filter in place.
                ImportFilters.Add(importFilter);
            }
            else
            {
                // Changes the found filter object in place, keeping its guid.
                FillSettings(EditImportFilter);
            }
        }

        private void FillSettings(RalveLia.Config.ImportFilters.ImportFilterBase importFilter)
        {
            // The dropdown value is split again here: the suffix chooses the type and the source
            // box, and the prefix chooses the match behavior below.
            var typeStrings = lstType.SelectedValue.Split('-');
            switch (typeStrings[1])
            {
                case "IP":
                    importFilter.type = RalveLia.Config.ImportFilters.ImportFilterType.IPAddress;
                    // Every value is trimmed and passed through TextHelper.CleanUrl before
                    // storing, IP addresses and host headers included.
                    importFilter.filterValue = EvbeDex.Common.Utilities.Text.TextHelper.CleanUrl(txtIPAddress.Text.Trim());
                    break;
                case "IPR":
                    importFilter.type = RalveLia.Config.ImportFilters.ImportFilterType.IPAddress;
                    // A range is stored as start, '-', end, which is the form SetFields splits
                    // back apart.
                    importFilter.filterValue = EvbeDex.Common.Utilities.Text.TextHelper.CleanUrl(txtIpRange.Text.Trim() + "-" + txtIpRange.Text2.Trim());
                    break;
                case "DIR":
                    importFilter.type = RalveLia.Config.ImportFilters.ImportFilterType.Directory;
                    importFilter.filterValue = EvbeDex.Common.Utilities.Text.TextHelper.CleanUrl(txtDirectory.Text.Trim());
                    break;
                case "HH":
                    importFilter.type = RalveLia.Config.ImportFilters.ImportFilterType.HostHeader;
                    importFilter.filterValue = EvbeDex.Common.Utilities.Text.TextHelper.CleanUrl(txtHostHeader.Text.Trim());
                    break;
                case "FILE":
                    importFilter.type = RalveLia.Config.ImportFilters.ImportFilterType.Exact;
                    importFilter.filterValue = EvbeDex.Common.Utilities.Text.TextHelper.CleanUrl(txtPathAndFileName.Text.Trim());
                    break;
                case "URI":
                    importFilter.type = RalveLia.Config.ImportFilters.ImportFilterType.RequestUri;
                    importFilter.filterValue = EvbeDex.Common.Utilities.Text.TextHelper.CleanUrl(txtRequestUri.Text.Trim());
                    break;

            }
            // Match behavior is set to inclusive for "IN"; on an "EX" selection it is reset to the
            // default behavior of a newly created filter of the same kind.
            if (typeStrings[0] == "IN")
            {
                importFilter.matchBehavior = RalveLia.Config.ImportFilters.ImportFilterMatchBehaviorType.InclusiveMatchingOnly;
            }
            else
            {
                importFilter.matchBehavior = CreateNewFilterItem(typeStrings[1]).matchBehavior;
            }
        }

        private bool ValidateInput()
        {
            // ValidateSettings runs first. The per-type checks below also write normalized text
            // back into their boxes, so Save then stores the trimmed, slash-converted values.
            if (!ValidateSettings()) return false;

            string errorText = "";
            bool success = true;
            // Selections without a case here, such as EX-IP, EX-IPR and EX-URI, pass with success
            // still true.
            switch (lstType.SelectedValue)
            {
                case "EX-DIR":
                    success = VerifyDirectory(lstType.SelectedValue, out errorText);
                    break;
                case "IN-DIR":
                    success = VerifyDirectory(lstType.SelectedValue, out errorText);
                    break;
                case "EX-HH":
                    success = VerifyHostHeader(out errorText);
                    break;
                case "IN-HH":
                    success = VerifyHostHeader(out errorText);
                    break;
                case "EX-FILE":
                    success = VerifyFile(out errorText);
                    break;
                case "EX-EXACT":
                    success = VerifyExactMatch(out errorText);
                    break;
            }

            if (!success)
            {
                // The per-type error message is shown through ResultFailure.
                ResultFailure = errorText;
            }

            return success;
        }

        private bool VerifyHostHeader(out string errorText)
        {
            // The trimmed text is written back so Save stores it; any '/' or '\' in the value
            // fails the check.
            txtHostHeader.Text = txtHostHeader.Text.Trim();
            if (txtHostHeader.Text.IndexOfAny(new[] { '/', '\\' }) >= 0)
            {
                errorText = HelperClasses.Strings.Client.Popups.frmImportFilter.Error_HostHeaderNoSlashes;
                return false;
            }
            errorText = "";
            return true;
        }

        private bool VerifyDirectory(string type, out string errorText)
        {
            // Normalizes in place: backslashes become '/', one Replace pass collapses doubled
            // slashes ("////" still leaves "//"), and a trailing '/' is added. For example,
            // "\logs\\old" becomes "/logs/old/".
            txtDirectory.Text = txtDirectory.Text.Trim().Replace("\\", "/").Replace("//", "/");
            if (!txtDirectory.Text.StartsWith("/"))
            {
                errorText = HelperClasses.Strings.Client.Popups.frmImportFilter.Error_DirectoryNeedsSlashPrefix;
                return false;
            }
            if (!txtDirectory.Text.EndsWith("/"))
            {
                txtDirectory.Text += "/";
            }
            // A bare "/" is rejected only for EX-DIR; IN-DIR may name the root.
            if (txtDirectory.Text == "/" && type == "EX-DIR")
            {
                errorText = HelperClasses.Strings.Client.Popups.frmImportFilter.Error_CannotExcludeRootDirectory;
                return false;
            } 
            errorText = "";
            return true;
        }

        private bool VerifyFile(out string errorText)
        {
            // Uses the same slash normalization as VerifyDirectory, but adds no trailing slash; a
            // leading '/' is the only requirement.
            txtPathAndFileName.Text = txtPathAndFileName.Text.Trim().Replace("\\", "/").Replace("//", "/");
            if (!txtPathAndFileName.Text.StartsWith("/"))
            {
                errorText = HelperClasses.Strings.Client.Popups.frmImportFilter.Error_FileNeedsSlashPrefix;
                return false;
            }
            errorText = "";
            return true;
        }
        private bool VerifyExactMatch(out string errorText)
        {
            // The trimmed value is written back, and an empty request URI fails.
            txtRequestUri.Text = txtRequestUri.Text.Trim();
            if (txtRequestUri.Text.IsNullOrEmpty())
            {
                errorText = HelperClasses.Strings.Client.Popups.frmImportFilter.Error_ExactPathNeedsValue;
                return false;
            }
            errorText = "";
            return true;
        }
    }
}
