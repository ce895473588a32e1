using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A drop down list with a label
    /// </summary>
    [ToolboxData("<{0}:DropDownSetting runat=\"server\" />")]
    public class DropDownSetting : BaseSetting
    {
        /// <summary>
        /// Made at construction, so items can be added before CreateControls runs.
        /// </summary>
        public DropDownList DropDownList = new DropDownList();

        [Bindable(true), DefaultValue(""), Category("Appearance")]
        public ListItemCollection Items
        {
            get { return DropDownList.Items; }
        }

        [Bindable(true), DefaultValue(""), Category("Appearance")]
        public string SelectedValue
        {
            get { return DropDownList.SelectedValue; }
            set { DropDownList.SelectedValue = value; }
        }

        /// <summary>
        /// The selected value as a number; 0 when nothing numeric is selected.
        /// </summary>
        public int SelectedValueInt
        {
            get
            {
                int val;
                return int.TryParse(DropDownList.SelectedValue, out val) ? val : 0;
            }
        }

        [Bindable(true), DefaultValue(-1), Category("Appearance")]
        public int SelectedIndex
        {
            get { return DropDownList.SelectedIndex; }
            set { DropDownList.SelectedIndex = value; }
        }

        public ListItem SelectedItem
        {
            get { return DropDownList.SelectedItem; }
        }

        [Bindable(true), DefaultValue(false), Category("Behavior")]
        public bool AutoPostBack
        {
            get { return DropDownList.AutoPostBack; }
            set { DropDownList.AutoPostBack = value; }
        }

        public event EventHandler SelectedIndexChanged
        {
            add { DropDownList.SelectedIndexChanged += value; }
            remove { DropDownList.SelectedIndexChanged -= value; }
        }

        protected override void CreateControls()
        {
            base.CreateControls();
            DropDownList.ID = this.ID + "_SettingDropDown";
            colSetting.Controls.Add(DropDownList);
        }

        public override void Focus()
        {
            base.Focus();
            DropDownList.Focus();
        }

        /// <summary>
        /// A read-only list is shown disabled, so it keeps its selection from view state.
        /// </summary>
        protected override void Render(HtmlTextWriter output)
        {
            DropDownList.Enabled = !ReadOnly;
            base.Render(output);
        }

        /// <summary>
        /// Any selection is valid.
        /// </summary>
        public override bool Validate(string validationGroup, out string reason)
        {
            reason = String.Empty;
            return true;
        }

        protected override void RegisterClientModules(ValidationSettings settings)
        {
            settings.vcID = DropDownList.ClientID;
        }
    }
}
