/*
 * Adds a labelled setting row to an ASP.NET table, with one cell for the label and one for the
 * setting's controls, and lets each subclass hook its own client-side validation into the page.
 * OnInit calls CreateControls to build both cells and then sets _initialized, so a LabelResourceID
 * set later updates the label at once. At render time a ValidationSettings object is passed to the
 * subclass's RegisterClientModules, and unless the row is ReadOnly the filled settings are
 * serialized into startup scripts. GlobalString turns a resource ID into text and is used for the
 * label and for each module's message.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.ComponentModel;
using EvbeDex.Common;
using System.Web.Script.Serialization;

namespace EvbeDex.HyperControls
{
    public abstract class BaseSetting : TableRow
    {
        /// <summary>
        /// Left cell of the row. CreateControls gives it an ID and a CSS class and adds it before
        /// colSetting, so it renders first. Render may hide it or give it another class.
        /// </summary>
        public TableCell colLabel = new TableCell();
        protected TableCell colSetting = new TableCell();
        /// <summary>
        /// Set by Focus and read only in Render, where it is passed to the $vc startup call as a
        /// lowercase JavaScript literal.
        /// </summary>
        protected bool isFocused = false;

        #region Publics
        private string _labelResourceID = null;

        [Category("Behavior")]
        [Bindable(true)]
        [DefaultValue("")]
        public string LabelResourceID
        {
            get
            {
                return _labelResourceID;
            }
            set
            {
                _labelResourceID = value;
                // Before OnInit the value is only stored, and CreateControls applies it later.
                // After init, the label text is resolved again straight away.
                if (_initialized)
                    colLabel.Text = GlobalString(LabelResourceID);
            }
        }

        /// <summary>
        /// The label's text, for a label that is not a resource
        /// </summary>
        public string LabelText
        {
            get { return colLabel.Text; }
            set { colLabel.Text = value; }
        }

        private string _validationGroup;
        [Bindable(true)]
        [Category("Behavior")]
        [DefaultValue("")]
        public string ValidationGroup
        {
            get { return _validationGroup; }
            set { _validationGroup = value; }
        }

        [Category("Behavior")]
        [Bindable(true)]
        [DefaultValue("")]
        public bool ReadOnly
        {
            get
            {
                // Kept in ViewState, so it survives postbacks. The other properties here are plain
                // fields and only hold what is set during the current request.
                return (bool)(ViewState["__readOnly"] ?? false);
            }
            set
            {
                ViewState["__readOnly"] = value;
            }
        }

        private bool _showLabelColumn = true;

        [Category("Behavior")]
        [Bindable(true)]
        [DefaultValue(true)]
        public bool ShowLabelColumn
        {
            get
            {
                return _showLabelColumn;
            }
            set
            {
                _showLabelColumn = value;
            }
        }

        private bool _shortLabelColumn;
        public bool ShortLabelColumn
        {
            get { return _shortLabelColumn; }
            set { _shortLabelColumn = value; }
        }
        #endregion

        /// <summary>
        /// Static and shared by every instance. GetPageResourceString strips this prefix from the
        /// page's type name before building a resource key.
        /// </summary>
        public static string BaseNamespace = "SMWeb.";

        /// <summary>
        /// When true, Render also registers scripts that call valSwitchTab if it exists and that
        /// set modules['isPostBack'].
        /// </summary>
        public bool RecentlyValidated = false;

        protected abstract void RegisterClientModules(ValidationSettings settings);

        #region Virtuals
        /// <summary>
        /// The base row always passes with an empty reason. Subclasses override this to check their
        /// own input.
        /// </summary>
        public virtual bool Validate(string validationGroup, out string reason)
        {
            reason = "";
            return true;
        }

        public bool Validate()
        {
            string reason;
            return Validate("", out reason);
        }

        public virtual string GetClientIDForFocus()
        {
            // Returns the client ID of the first control in the setting cell, or "" when that cell
            // has no children.
            return ((colSetting.Controls.Count == 0) ? "" : colSetting.Controls[0].ClientID);
        }
        #endregion

        public virtual void Focus()
        {
            isFocused = true;
        }

        /// <summary>
        /// Cell IDs come from the row's ID: a row with ID "Email" gets "Email_Label" and
        /// "Email_Setting". Subclasses that override this need to call it so the two cells exist.
        /// </summary>
        protected virtual void CreateControls()
        {
            //Label
            colLabel.ID = this.ID + "_Label";
            colLabel.CssClass = "Indent Fixed";
            if (LabelResourceID.HasValue())
                colLabel.Text = GlobalString(LabelResourceID);
            this.Controls.Add(colLabel);

            //Setting
            colSetting.ID = this.ID + "_Setting";
            colSetting.CssClass = "Setting";
            this.Controls.Add(colSetting);
        }

        protected bool _initialized = false;
        protected BaseSetting() { }

        public bool IsInValidationGroup(string validationGroup)
        {
            // An empty requested group matches every row. A row with no group matches only an
            // empty request. Otherwise ValidationGroup is a comma-separated list, and the row
            // matches if any entry passes EqualsInvariant against the request.
            if (string.IsNullOrEmpty(validationGroup))
                return true;
            else if (string.IsNullOrEmpty(ValidationGroup))
                return false;
            var grps = ValidationGroup.SplitAndTrim(',');
            foreach (var grp in grps)
            {
                if (grp.EqualsInvariant(validationGroup))
                    return true;
            }
            return false;
        }

        protected override void Render(HtmlTextWriter writer)
        {
            ValidationSettings vsettings = new ValidationSettings();
            // The resolved label text goes into the settings before the subclass fills in its
            // modules.
            vsettings.lt = GlobalString(LabelResourceID);

            // A read-only row registers no client script at all, but its cells still render below.
            if (!ReadOnly)
            {
                RegisterClientModules(vsettings);

                if (RecentlyValidated)
                {
                    ClientScriptProxy.Current.RegisterStartupScript(this, this.GetType(), "SelectTab", "Sys.Application.add_init(function() {if (self.valSwitchTab) self.valSwitchTab();});", true);
                    // bool.ToString gives "True" or "False", so it is lowercased to form a
                    // JavaScript literal.
                    ClientScriptProxy.Current.RegisterStartupScript(this, this.GetType(), "ValidationSettingsPostback", "modules['isPostBack']=" + this.Page.IsPostBack.ToString().ToLower() + ";", true);
                }

                JavaScriptSerializer encoder = new JavaScriptSerializer();
                string vsettingsJson;

                // Scripts are emitted only when the subclass set vcID and added at least one
                // module name to VMs.
                if (vsettings.vcID.HasValue() && vsettings.VMs.Count > 0)
                {
                    // Each message key is "~~Validation_" plus the module name. GlobalString
                    // strips the first tilde, so a module "req" looks up the global resource
                    // "~Validation_req". Each script is keyed by the module name.
                    foreach (string vm in vsettings.VMs)
                    {
                        // Each module's message text is serialised into a quoted script string.
                        ClientScriptProxy.Current.RegisterStartupScript(this, this.GetType(), vm, "modules['" + vm + "_txt']=" + encoder.Serialize(GlobalString("~~Validation_" + vm)) + ";", true);
                    }
                    vsettingsJson = encoder.Serialize(vsettings);
                    // Keyed by this row's ClientID, so each row gets its own $vc call with its
                    // settings JSON and its focus flag.
                    ClientScriptProxy.Current.RegisterStartupScript(this, this.GetType(), this.ClientID + "_startup", "$vc(" + vsettingsJson + "," + isFocused.ToString().ToLower() + ");", true);
                }
            }

            // Hiding the label moves the setting cell's layout: it gets "Setting" with a short
            // label column, or "Indent Setting" without one.
            if (!ShowLabelColumn)
            {
                colLabel.Visible = ShowLabelColumn;
                if (ShortLabelColumn)
                    colSetting.CssClass = "Setting";
                else
                    colSetting.CssClass = "Indent Setting";
            }
            // Applied even when the label is hidden, and it replaces the "Indent Fixed" class set
            // in CreateControls.
            if (ShortLabelColumn)
                colLabel.CssClass = "FixedShort";

            base.Render(writer);
        }

        protected string GlobalString(string id)
        {
            // Null or empty gives "". An ID starting with "@" is passed whole to the global
            // resources. One starting with "~" loses that tilde first. Any other ID is treated as
            // page-specific.
            if (id.IsNullOrEmpty())
                return "";
            else if (id.StartsWithInvariant("@"))
                return ResourceManager.GetGlobalResourceString(id);
            else if (id.StartsWithInvariant("~"))
                return ResourceManager.GetGlobalResourceString(id.Substring(1));
            else return GetPageResourceString(id);
        }

        private string GetPageResourceString(string ID)
        {
            // At run time an ASP.NET page is a generated subclass of its code-behind class, so
            // BaseType names the code-behind. For example, "SMWeb.Admin.Users" becomes
            // "Admin.Users", and ID "Title" looks up "Admin.Users_Title".
            string pageName = this.Page.GetType().BaseType.ToString();
            if (pageName.StartsWith(BaseNamespace))
                pageName = pageName.Substring(BaseNamespace.Length);
            return ResourceManager.GetGlobalResourceString(string.Format("{0}_{1}", pageName, ID),
                   string.Format("{0}_", pageName));
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            // Markup properties are set before Init, so until this point LabelResourceID setters
            // only store the value, and CreateControls applies it.
            CreateControls();
            _initialized = true;
        }

        protected string VirtualAppPath
        {
            get
            {
                string rtn = string.Empty;
                // Outside a request this returns an empty string. Otherwise the application path
                // always starts and ends with a slash: "/app" becomes "/app/", and "/" stays "/".
                if (HttpContext.Current != null && HttpContext.Current.Request != null)
                {
                    string s = HttpContext.Current.Request.ApplicationPath;
                    if (!s.StartsWith("/"))
                        s = "/" + s;
                    if (!s.EndsWith("/"))
                        s += "/";
                    rtn = s;
                }
                return rtn;
            }

        }
    }
}
