using System;
using System.ComponentModel;
using System.Web.UI.WebControls;
using System.Web.UI;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A WebControl that's purpose is to provide an easy interface for module development.
    /// Use of CheckBoxSetting is encourage when creating a setting that contains a simple true or false value. 
    /// It also provides an easy interface for developing modules, using a simple Binding construction similar 
    /// to the ASP.NET v2.0 databinding model.
    /// </summary>
    public class CheckBoxSetting : BaseSetting
    {
        /// <summary>
        /// CheckBox object for the checkbox setting
        /// </summary>
        public CheckBox CheckBox {get; private set;}

        /// <summary>
        /// Constructor
        /// </summary>
        public CheckBoxSetting()
            : base()
        {
            CheckBox = new CheckBox();
        }

        /// <summary>
		/// Resource ID of the text to display next to the checkbox for this CheckBoxSetting
		/// </summary>
        #region bindable properties
        [Category("Behavior")]
        [Bindable(true)]
        [DefaultValue("")]
        #endregion bindable properties
        public string CheckBoxResourceID { get; set; }

        #region bindable properties
        /// <summary>
        /// State of the checkbox
        /// </summary>
        [Bindable(true)]
        [Category("Appearance")]
        [DefaultValue("")]
        #endregion bindable properties
        public bool Checked {
			get { return CheckBox.Checked; }
			set{ CheckBox.Checked = value;} }

        #region bindable properties
        /// <summary>
        /// Should the checkbox perform an automatic postback when checked?
        /// </summary>
        [Bindable(true)]
        [DefaultValue("")]
        [Category("Appearance")]
        #endregion bindable properties
        public bool AutoPostBack
        {
            get { return CheckBox.AutoPostBack; }
            set { CheckBox.AutoPostBack = value; }
        }

        #region bindable properties
        /// <summary>
        /// Text to display that corresponds to the checkbox
        /// </summary>
        [Bindable(true)]
        [DefaultValue("")]
        [Category("Appearance")]
        #endregion bindable properties
        public string Text {
            get { return CheckBox.Text; }
            set { CheckBox.Text = value; }
        }


        #region HyperModule Implementation

        protected override void CreateControls()
        {
            base.CreateControls();

            CheckBox.ID = this.ID + "_SettingCheck";
            // The resource text only replaces Text when a resource ID is given, so Text set
            // directly is kept otherwise.
            if (CheckBoxResourceID.HasValue())
                CheckBox.Text = GlobalString(CheckBoxResourceID);
            colSetting.Controls.Add(CheckBox);
        }
        /// <summary>
        /// The base Focus is not called here, unlike the other settings; only the checkbox receives
        /// focus.
        /// </summary>
        public override void Focus()
        {
            CheckBox.Focus();
        }
        /// <summary>
        /// A checkbox always passes validation; the early exit only mirrors the other settings.
        /// </summary>
        public override bool Validate(string validationGroup, out string reason)
        {
            reason = String.Empty;
            if (!Visible || ReadOnly || !IsInValidationGroup(validationGroup))
                return true;

            return true;
        }

        /// <summary>
        /// Left empty so that no browser validation modules are registered for a checkbox.
        /// </summary>
        protected override void RegisterClientModules(ValidationSettings settings)
        {}

        #endregion
    }
}
