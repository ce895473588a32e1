/*
 * Provides a labeled text-entry setting. CreateControls places a text box, right-hand label
 * literals and a read-only label into the setting cell. Render then shows either the box or the
 * label depending on ReadOnly. Text writes to both controls so they stay in step, and reads from
 * whichever one ReadOnly selects. The same rules are expressed twice: RegisterClientModules names
 * client validation modules and parameters, while Validate re-checks the text on the server and
 * returns a localized reason for the first failure. TextCheckBoxSetting adds a trailing checkbox
 * and a rule requiring text when it is checked.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.HyperControls;
using EvbeDex.Common.Text;

namespace EvbeDex.HyperControls
{
	/// <summary>
	/// Creates an editable text box with a label
	/// </summary>
	[ToolboxData("<{0}:TextSetting runat=\"server\" />")]
	public class TextSetting : BaseSetting
	{

		private TextBox _textbox;
		/// <summary>
		/// Text box inside the setting.
		/// </summary>
		public TextBox TextBox
		{
			get { return _textbox; }
			private set { _textbox = value; }
		}

		/// <summary>
		/// Shown instead of the text box when ReadOnly is set; it receives the same text through
		/// the Text setter.
		/// </summary>
		private Label _readonlyLabel;
		public Label LabelForReadOnlyMode
		{
			get { return _readonlyLabel; }
			private set { _readonlyLabel = value; }
		}

		[Bindable(true)]
		[DefaultValue("")]
		[Category("Appearance")]
		public string Text
		{
			// Reading follows ReadOnly, so text typed into the box is not returned while
			// read-only. Both controls are created in the constructor, so neither branch sees
			// null.
			get { return ReadOnly ? LabelForReadOnlyMode.Text : TextBox.Text; }
			set
			{
				// Both controls get the value, so switching ReadOnly later still shows the same
				// text.
				TextBox.Text = value;
				LabelForReadOnlyMode.Text = value;
			}
		}

		/// <summary>
		/// Width of the text box in characters.
		/// </summary>        
		#region bindable properties
		[Bindable(true)]
		[Category("Appearance")]
		[DefaultValue(14)]
		#endregion bindable properties
		public int Columns
		{
			// Passes straight through to the inner text box, so it can be set before
			// CreateControls runs.
			get { return TextBox.Columns; }
			set { TextBox.Columns = value; }
		}
		/// <summary>
		/// What is the maximum length (if any) that the setting can have?
		/// </summary>        
		#region bindable properties
		[DefaultValue(0)]
		[Category("Behavior")]
		[Bindable(true)]
		#endregion bindable properties
		public int MaxLength
		{
			// A value of 0 means no limit; Validate checks the length only when it is non-zero.
			get { return TextBox.MaxLength; }
			set { TextBox.MaxLength = value; }
		}

		#region Bindable settings

		/// <summary>
		/// Should the setting have a value?
		/// </summary>
		#region bindable properties
		[Category("Appearance")]
		[DefaultValue(false)]
		[Bindable(true)]
		#endregion bindable properties
		public bool RequiresValue
		{
			// Also drives the client rules: false adds vmOptional, true adds vmNotBlank and sets
			// the vmRequired parameter.
			get { return _requiresValue; }
			set { _requiresValue = value; }
		}
		private bool _requiresValue = false;

		/// <summary>
		/// Should the text setting be determined inValid when inValid characters are included?
		/// </summary>
		#region bindable properties
		[Bindable(true)]
		#region bindable properties
		[Category("Appearance")]
		[DefaultValue(false)]
		#endregion bindable properties
		#endregion bindable properties
		public bool RequiresNoInvalidChars
		{
			// When true, Validate rejects text containing any character from InvalidChars.
			get { return _requiresNoInvalidChars; }
			set { _requiresNoInvalidChars = value; }
		}
		private bool _requiresNoInvalidChars = false;

		#region bindable properties
		[Category("Appearance")]
		[Bindable(true)]
		#region bindable properties
		[DefaultValue(false)]
		#endregion bindable properties
		#endregion bindable properties
		public bool RequiresNotEmail
		{
			// When true, any text containing "@" is rejected.
			get { return _requiresNotEmail; }
			set { _requiresNotEmail = value; }
		}
		private bool _requiresNotEmail = false;

		#region bindable properties
		[DefaultValue(false)]
		#region bindable properties
		[Category("Appearance")]
		[Bindable(true)]
		#endregion bindable properties
		#endregion bindable properties
		public bool RequiresEmail
		{
			// On the server the email format is checked only when RequiresValue is also true; the
			// client module is added on this flag alone.
			get { return _requiresEmail; }
			set { _requiresEmail = value; }
		}
		private bool _requiresEmail = false;

		#region bindable properties
		[DefaultValue("")]
		#region bindable properties
		[Bindable(true)]
		#region bindable properties
		[Category("Appearance")]
		#endregion bindable properties
		#endregion bindable properties
		#endregion bindable properties
		public string RequiredIfChecked
		{
			get { return _requiredIfChecked; }
			set { _requiredIfChecked = value; }
		}
		/// <summary>
		/// Holds the ID of a CheckBoxSetting among the parent's controls; when that box is checked,
		/// this text may not be empty.
		/// </summary>
		private string _requiredIfChecked = null;

		//right label
		[Category("Appearance")]
		[Bindable(true)]
		[DefaultValue("")]
		private string _rightLabelResourceID;
		public string RightLabelResourceID
		{
			get { return _rightLabelResourceID; }
			set
			{
				_rightLabelResourceID = value;
				// When _initialized is true the existing literal is updated in place; otherwise
				// only the ID is stored, and CreateControls reads it when it builds the literal.
				if (_initialized)
					_rightLabelLiteral.Text = " " + GlobalString(value);
			}
		}
		private LiteralControl _rightLabelLiteral;
		/// <summary>
		/// Null until CreateControls runs, since that is where the literal is created.
		/// </summary>
		public LiteralControl RightLabelLiteral
		{
			get { return _rightLabelLiteral; }
		}

		#region bindable properties
		[Bindable(true)]
		[DefaultValue("")]
		#region bindable properties
		[Category("Appearance")]
		#endregion bindable properties
		#endregion bindable properties
		public string RightLabelResourceID2
		{
			get { return _rightLabelResourceID2; }
			set { _rightLabelResourceID2 = value; }
		}
		/// <summary>
		/// Unlike RightLabelResourceID, changing this after CreateControls has no effect: its
		/// literal is created once and not kept.
		/// </summary>
		private string _rightLabelResourceID2;

		/// <summary>
		/// Control the auto complete behavior of the setting.
		/// </summary>
		#region bindable
		[Category("Behavior")]
		[Bindable(true)]
		#region bindable properties
		[DefaultValue(AutoCompleteType.None)]
		#endregion bindable properties
		#endregion bindable
		public AutoCompleteType AutoCompleteType
		{
			// Passes straight through to the inner text box.
			get {return TextBox.AutoCompleteType;}
			set {TextBox.AutoCompleteType = value;}
		}

		#endregion Bindable settings

		/// <summary>
		/// Creating the inner controls here, not in CreateControls, lets Text, Columns, MaxLength
		/// and the like be set before the control tree is built.
		/// </summary>
		public TextSetting() : base()
		{
			TextBox = new TextBox();
			LabelForReadOnlyMode = new Label();
		}

		#region HyperModule Members

		protected override void CreateControls()
		{
			base.CreateControls();

			// Inner IDs derive from the setting's own ID, e.g. an ID of Email gives
			// Email_SettingText, so settings on one page do not collide.
			TextBox.ID = this.ID + "_SettingText";
			TextBox.CssClass = "text";
			colSetting.Controls.Add(TextBox);

			// The literal is added even when empty, so a later RightLabelResourceID assignment has
			// somewhere to put its text.
			_rightLabelLiteral = new LiteralControl();
			if (RightLabelResourceID.HasValue())
				_rightLabelLiteral.Text = " " + GlobalString(RightLabelResourceID);

			colSetting.Controls.Add(_rightLabelLiteral);
			if (RightLabelResourceID2.HasValue())
				colSetting.Controls.Add(new LiteralControl(" " + GlobalString(RightLabelResourceID2)));

			// The read-only label sits in the same cell as the box; Render decides which of the
			// two is visible.
			LabelForReadOnlyMode.ID = this.ID + "_ReadOnlyLabel";
			colSetting.Controls.Add(LabelForReadOnlyMode);
		}


		/// <summary>
		/// Focus targets the inner text box's client ID, not the wrapper's.
		/// </summary>
		public override string GetClientIDForFocus()
		{
			return TextBox.ClientID;
		}

		public override void Focus()
		{
			base.Focus();
			TextBox.Focus();
		}

		public override bool Validate(string validationGroup, out string reason)
		{
			reason = String.Empty;

			// Settings that are read-only, hidden or outside the requested validation group always
			// pass, with an empty reason.
			if (ReadOnly || !IsInValidationGroup(validationGroup) || !Visible)
				return true;

            // Rules run in a fixed order and stop at the first failure: invalid characters, blank,
            // email format, email forbidden, required-if-checked, then length.
            if (RequiresNoInvalidChars && TextBox.Text.IndexOfAny(InvalidChars) != -1)
            {
                reason = String.Format(GlobalString("@Validation_InvalidChars"), GlobalString(LabelResourceID));
                return false;
            }

            if (RequiresValue && TextBox.Text.IsNullOrEmpty())
            {
                reason = String.Format(GlobalString("@Validation_NotBlank"), GlobalString(LabelResourceID));
                return false;
            }
			// Blank text has already failed above, so the email parser only sees non-empty text
			// here.
			if (RequiresValue && RequiresEmail && !EmailParser.IsValidEmail(TextBox.Text))
			{
				reason = String.Format(GlobalString("@Validation_Email"), GlobalString(LabelResourceID));
				return false;
			}
			// Any "@" counts, e.g. "a@b" fails.
			if (RequiresNotEmail && TextBox.Text.Contains("@"))
			{
				reason = String.Format(GlobalString("@Validation_NotEmail"), GlobalString(LabelResourceID));
				return false;
			}

			//require field if other field is checked
			if (RequiredIfChecked.HasValue())
			{
				// The checkbox is found by ID among the parent's controls; if it is missing or is
				// not a CheckBoxSetting, the rule is skipped.
				CheckBoxSetting theCheckbox = Parent.FindControl(RequiredIfChecked) as CheckBoxSetting;
				if (theCheckbox != null)
				{
                    if (theCheckbox.Checked && TextBox.Text.IsNullOrEmpty())
					{
						reason = String.Format(GlobalString("@Validation_RequiredIfChecked"), GlobalString(LabelResourceID));
						return false;
					}
				}
			}

			if (MaxLength != 0 && TextBox.Text.Length > MaxLength)
			{
				// For example, MaxLength 10 with 11 characters fails; the message format receives
				// the label as {0} and the limit as {1}.
				reason = String.Format(GlobalString("@Validation_TooLong"), GlobalString(LabelResourceID), MaxLength);
				return false;
			}

			return true;
		}

        /// <summary>
        /// Shared by all instances; IndexOfAny fails the text on a single occurrence of any of
        /// these characters.
        /// </summary>
        private static char[] InvalidChars = new char[] { '/', ':', '*', '?', '|', '<', '>', '"' };


		protected override void Render(HtmlTextWriter output)
		{
			// Visibility is applied at render time, so whatever ReadOnly holds when rendering
			// starts decides which control appears.
			TextBox.Visible = !ReadOnly;
			LabelForReadOnlyMode.Visible = ReadOnly;

			base.Render(output);
		}

		protected override void RegisterClientModules(ValidationSettings settings)
		{
			// vmOptional marks a field the client may leave blank, and vcID points every module at
			// the text box.
			if (!RequiresValue)
				settings.VMs.Add("vmOptional");
			settings.vcID = TextBox.ClientID;
			if (RequiresValue) settings.VMs.Add("vmNotBlank");
			if (RequiresNotEmail) settings.VMs.Add("vmNotEmail");
			if (RequiresEmail) settings.VMs.Add("vmEmail");
			if (RequiresNoInvalidChars) settings.VMs.Add("vmNoInvalidChars");

			//Require field if other field is checked
			if (RequiredIfChecked.HasValue())
			{
				// This uses the same lookup as Validate, so the client module and its checkbox
				// parameter are added only when the server rule would also apply.
				CheckBoxSetting theCheckbox = Parent.FindControl(RequiredIfChecked) as CheckBoxSetting;
				if (theCheckbox != null)
				{
					settings.VMs.Add("vmRequiredIfChecked");
					settings.VPs["vmRequiredCheckbox"] = theCheckbox.CheckBox.ClientID;
				}
			}
			settings.VPs["vmRequired"] = RequiresValue;
		}



		#endregion
	}

    /// <summary>
    /// TextSetting which has a checkbox beside the text box
    /// </summary>
    public class TextCheckBoxSetting : TextSetting
    {
        public CheckBox CheckBox { get; set; }

        /// <summary>
        /// Resource ID of the text to display for the checkbox
        /// </summary>
        #region bindable properties
        [Bindable(true)]
        #region bindable properties
        [Category("Behavior")]
        [DefaultValue("")]
        #endregion bindable properties
        #endregion bindable properties
        public string CheckBoxResourceID { get; set; }

        #region bindable properties
        /// <summary>
        /// Is the password box filled in required if this check box is checked
        /// </summary>
        #region bindable
        [Bindable(true)]
        #region bindable properties
        [Category("Behavior")]
        [DefaultValue("")]
        #endregion bindable properties
        #endregion bindable
        #endregion bindable properties
        public bool RequireValueIfChecked { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public TextCheckBoxSetting()
            : base()
        {
            // The checkbox is created here so Checked can be read or set before CreateControls
            // runs.
            CheckBox = new CheckBox();
        }

        #region bindable properties
        /// <summary>
        /// What is the state of the check box?
        /// </summary>
        [DefaultValue("")]
        #region bindable properties
        [Category("Appearance")]
        #endregion bindable properties
        [Bindable(true)]
        #endregion bindable properties
        public bool Checked
        {
            get { return CheckBox.Checked; }
            set { CheckBox.Checked = value; }
        }

        protected override void CreateControls()
        {
            base.CreateControls();
            CheckBox.Text = GlobalString(CheckBoxResourceID);
            // It is added after all the base controls, so the checkbox follows the read-only label
            // in the cell.
            colSetting.Controls.Add(CheckBox);
        }

        protected override void RegisterClientModules(ValidationSettings settings)
        {
            base.RegisterClientModules(settings);
            if (RequireValueIfChecked)
                settings.VMs.Add("vmRequiredIfChecked");
            // The checkbox client ID is passed even when RequireValueIfChecked is false; only the
            // module itself depends on the flag.
            settings.VPs["vmRequiredCheckbox"] = this.CheckBox.ClientID;
        }

        public override bool Validate(string validationGroup, out string reason)
        {
            reason = String.Empty;
            if (!Visible || ReadOnly || !IsInValidationGroup(validationGroup))
                return true;
            // It repeats the base's short-circuit first, so hidden or read-only settings pass
            // without running the base rules.
            if (!base.Validate(validationGroup, out reason))
                return false;

            // A checked box with empty text fails; this reads TextBox.Text directly rather than
            // Text.
            if (RequireValueIfChecked && CheckBox.Checked && TextBox.Text.IsNullOrEmpty())
            {
                reason = String.Format(GlobalString("@Validation_RequireValueIfChecked"), GlobalString(LabelResourceID));
                return false;
            }
            return true;
        }
    }
}
