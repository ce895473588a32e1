using System;
using System.ComponentModel;
using System.Web.UI.WebControls;
using System.Web.UI;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A double kind of drop down, that has two drop downs seperated by something, creating a hierarchical dropdown
    /// </summary>
    public class DoubleDropDownSetting : BaseSetting
    {
	    /// <summary>
	    /// The lists are public fields made at construction, so items can be added before
	    /// CreateControls runs.
	    /// </summary>
	    public DropDownList DropDownList1 = new DropDownList();
	    public DropDownList DropDownList2 = new DropDownList();


        #region HyperModule Members
        public DoubleDropDownSetting() : base()
        { 
        }
        #region bindable properties
        [DefaultValue("")]
        [Bindable(true)]
        [Category("Appearance")]
        #endregion bindable properties
        public string SeperatorResourceID { get; set; }
        /// <summary>
		/// ListItemCollection for the first drop down
		/// </summary>
        #region bindable propertiles
        [Bindable(true)]
        [DefaultValue("")]
        [Category("Appearance")]
        #endregion bindable properties
        public ListItemCollection Items1
        {
            get { return DropDownList1.Items; }
        }

        /// <summary>
		/// ListItemCollection for the second drop down
		/// </summary>
        #region bindable propertiles
        [DefaultValue("")]
        [Category("Appearance")]
        [Bindable(true)]
        #endregion bindable properties
        public ListItemCollection Items2
		{
			get { return DropDownList2.Items; }
		}

        /// <summary>
		/// The value of the selected item in the first drop down
		/// </summary>
        #region bindable properties
        [Bindable(true)]
        [Category("Appearance")]
        [DefaultValue("")]
        #endregion bindable properties
        public String SelectedValue1
        {
            get { return DropDownList1.SelectedValue; }
            // Setting a value that is not among the items throws when the list renders or binds,
            // so fill Items1 first.
            set { DropDownList1.SelectedValue = value; }
        }

        /// <summary>
		/// The value of the selected item in the second drop down
		/// </summary>
        #region bindable properties
        [DefaultValue("")]
        [Category("Appearance")]
        [Bindable(true)]
        #endregion bindable properties
        public String SelectedValue2
        {
            get { return DropDownList2.SelectedValue; }
            // Items2 must already hold the value being selected, as with SelectedValue1.
            set { DropDownList2.SelectedValue = value; }
        }

        /// <summary>
		/// The selected item in the first drop down
		/// </summary>
        #region bindable properties
        [DefaultValue("")]
        [Bindable(true)]
        [Category("Appearance")]
        #endregion bindable properties
        public ListItem SelectedItem1
        {
            get { return DropDownList1.SelectedItem; }
        }

        /// <summary>
		/// The selected item in the second drop down
        /// </summary>
        #region bindable properties
        [Category("Appearance")]
        [DefaultValue("")]
        [Bindable(true)]
        #endregion bindable properties
        public ListItem SelectedItem2
        {
            get { return DropDownList2.SelectedItem; }
        }

        /// <summary>
		/// The index of the selected item in the first drop down
		/// </summary>
        #region bindable properties
        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue("")]
        #endregion bindable properties
        public int SelectedIndex1
        {
            get { return DropDownList1.SelectedIndex; }
            // An index outside the item range throws; -1 clears the selection.
            set { DropDownList1.SelectedIndex = value; }
        }

        /// <summary>
		/// The index of the selected item in the second drop down
		/// </summary>
        #region bindable properties
        [Bindable(true)]
        [Category("Appearance")]
        [DefaultValue("")]
        #endregion bindable properties
        public int SelectedIndex2
        {
            get { return DropDownList2.SelectedIndex; }
            set { DropDownList2.SelectedIndex = value; }
        }

        protected override void CreateControls()
        {
            base.CreateControls();

            DropDownList1.ID = this.ID + "_SettingDropDown1";
            colSetting.Controls.Add(DropDownList1);

            // The separator is always added, even when SeperatorResourceID is empty, leaving two
            // spaces between the lists.
            colSetting.Controls.Add(new LiteralControl(" " + GlobalString(SeperatorResourceID) + " "));

            DropDownList2.ID = this.ID + "_SettingDropDown2";
            colSetting.Controls.Add(DropDownList2);
        }
        public override void Focus()
        {
            base.Focus();
            DropDownList1.Focus();
        }
        /// <summary>
        /// Both lists always pass validation; a selection is not required.
        /// </summary>
        public override bool Validate(string validationGroup, out string reason)
        {
            reason = String.Empty;
            if (!Visible || ReadOnly || !IsInValidationGroup(validationGroup))
                return true;

            return true;
        }

        protected override void RegisterClientModules(ValidationSettings settings)
        {
            // Browser validation targets the first list only; no validation modules are added.
            settings.vcID = DropDownList1.ClientID;
        }
        #endregion

    }

}
