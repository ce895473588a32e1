using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.HyperControls
{
    [ToolboxData("<{0}:TextSetting runat=\"server\" />")]
    public class CheckBoxListSetting : BaseSetting
    {
        #region Members

        /// <summary>
        /// The stored checkbox list
        /// </summary>
        public System.Web.UI.WebControls.CheckBoxList CheckBoxList = new System.Web.UI.WebControls.CheckBoxList();

        /// <summary>
        /// The label to use to report the selected check boxes
        /// </summary>
        public Label LabelForReadOnlyMode = new Label();

        #endregion
        #region Properties

        /// <summary>
        /// The list items in the checkbox list
        /// </summary>
        [Bindable(true), DefaultValue(""), Category("Appearance")]
        public ListItemCollection Items
        {
            get
            {
                return CheckBoxList.Items;
            }
        }

        /// <summary>
        /// Defines the checkbox list property RepeatColumns
        /// </summary>
        [Bindable(true)]
        [Category("Appearance")]
        [DefaultValue(1)]
        public int RepeatColumns
        {
            get
            {
                return CheckBoxList.RepeatColumns;
            }
            set
            {
                CheckBoxList.RepeatColumns = value;
            }
        }

        /// <summary>
        /// Defines the repeat layout of the checkboxes
        /// </summary>
        [Bindable(true)]
        [Category("Appearance")]
        [DefaultValue(RepeatLayout.Flow)]
        public RepeatLayout RepeatLayout
        {
            get
            {
                return CheckBoxList.RepeatLayout;
            }
            set
            {
                CheckBoxList.RepeatLayout = value;
            }
        }


        /// <summary>
        /// Defines the repeat direction
        /// </summary>
        [Category("Appearance"), Bindable(true), DefaultValue(RepeatDirection.Vertical)]
        public RepeatDirection RepeatDirection
        {
            get
            {
                return CheckBoxList.RepeatDirection;
            }
            set
            {
                CheckBoxList.RepeatDirection = value;
            }
        }

        #endregion
        #region Methods - Protected

        /// <summary>
        /// Creates the controls
        /// </summary>
        protected override void CreateControls()
        {
            base.CreateControls();
            // The child IDs are derived from this control's ID, so two settings on one page need
            // distinct IDs to avoid clashing.
            CheckBoxList.ID = this.ID + "_SettingCheckBox";
            colSetting.Controls.Add(CheckBoxList);

            // The label is always added next to the list; Render decides which of the two is
            // shown.
            LabelForReadOnlyMode.ID = this.ID + "_ReadOnlyLabel";
            colSetting.Controls.Add(LabelForReadOnlyMode);
        }

        /// <summary>
        /// Called before rendering occurs to some extra things
        /// </summary>
        /// <param name="e">Event args for the prerender method</param>
        protected override void OnPreRender(EventArgs e)
        {
            // The CSS class is only applied in table layout; flow layout keeps whatever CssClass
            // was set.
            if (CheckBoxList.RepeatLayout == RepeatLayout.Table)
                CheckBoxList.CssClass = "CheckboxList";
            base.OnPreRender(e);
        }

        /// <summary>
        /// Handles rendering the control
        /// </summary>
        /// <param name="output">The html to render the control</param>
        protected override void Render(HtmlTextWriter output)
        {
            // The list and the read-only label are swapped just before rendering, so a change to
            // ReadOnly made late in the page cycle still takes effect.
            CheckBoxList.Visible = !ReadOnly;
            LabelForReadOnlyMode.Visible = ReadOnly;
            if (ReadOnly)
            {
                string text = string.Empty;
                foreach (ListItem item in CheckBoxList.Items)
                    if (item.Selected)
                        text += (text.Length > 0 ? ", " : string.Empty) + System.Web.HttpUtility.HtmlEncode(item.Text);
                LabelForReadOnlyMode.Text = text;
            }
            base.Render(output);
        }

        #endregion
        #region Methods - Public

        /// <summary>
        /// Focuses this settings control
        /// </summary>
        public override void Focus()
        {
            base.Focus();
            CheckBoxList.Focus();
        }

        /// <summary>
        /// Validates this setting control
        /// </summary>
        /// <param name="reason">The reason if it is not valid</param>
        /// <returns>True if the setting is valid, false otherwise</returns>
        public override bool Validate(string validationGroup, out string reason)
        {
            reason = string.Empty;
            // Every path returns true, so this setting never fails server-side validation whatever
            // is checked.
            if (!Visible || ReadOnly || !IsInValidationGroup(validationGroup)) return true;
            return true;
        }

        protected override void RegisterClientModules(ValidationSettings settings)
        {
            // This replaces the base registration without calling it, so only the validated
            // control ID is set and no modules are added here.
            settings.vcID = CheckBoxList.ClientID;
        }

        #endregion
    }
}
