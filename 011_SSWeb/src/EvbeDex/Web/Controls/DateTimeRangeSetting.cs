/*
 * Renders a pair of date, time or date-and-time pickers side by side so a user can enter a start
 * and an end value, with labels that stand in for them when the setting is read-only. Mode picks
 * one picker kind for both ends. CreateControls adds only that kind, plus both labels, to a
 * one-row table inside colSetting. SelectedDate1 and SelectedDate2 read and write the matching
 * picker and keep each label's text in step. Render then shows either the pickers or the labels
 * according to ReadOnly, and in read-only mode the values are parsed back from the label text.
 */
using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;
using Telerik.Web.UI;
using EvbeDex.HyperControls;
using EvbeDex.HyperControls.BaseAppControls;

namespace EvbeDex.Web.Controls
{
    /// <summary>
    /// Settings control for a date and time
    /// </summary>
    [ToolboxData("<{0}:DateTimeRangeSetting runat=\"server\" />")]
    public class DateTimeRangeSetting : BaseSetting
    {
        /// <summary>
        /// Every picker and label is built here rather than in CreateControls because the
        /// SelectedDate getters and setters use them directly. A value set before the control tree
        /// exists still lands in a picker and its label. Checkbox is not built here and stays null
        /// until CreateControls runs with CheckableLabel set.
        /// </summary>
        public DateTimeRangeSetting()
        {
            DateTimePicker1 = new RadDateTimePicker();
            DatePicker1 = new RadDatePicker();
            TimePicker1 = new RadTimePicker();
            DateTimePicker2 = new RadDateTimePicker();
            DatePicker2 = new RadDatePicker();
            TimePicker2 = new RadTimePicker();
            LabelForReadOnlyMode1 = new Label();
            LabelForReadOnlyMode2 = new Label();
            LabelBetween = new Label();
        }
        #region Public Enums
        /// <summary>
        /// Enumeration for setting modes.
        /// </summary>
        public enum Modes
        {
            Date,
            Time,
            DateTime
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// When true, CreateControls puts a CheckBox showing CheckableLabelText into colLabel and
        /// exposes it through Checkbox.
        /// </summary>
        public bool CheckableLabel { get; set; }
        public string CheckableLabelText { get; set; }
        public CheckBox Checkbox { get; private set; }
        public RadDateTimePicker DateTimePicker1 { get; private set; }
        public RadDatePicker DatePicker1 { get; private set; }
        public RadTimePicker TimePicker1 { get; private set; }
        public RadDateTimePicker DateTimePicker2 { get; private set; }
        public RadDatePicker DatePicker2 { get; private set; }
        public RadTimePicker TimePicker2 { get; private set; }
        /// <summary>
        /// Each label holds the formatted text of one end of the range. In read-only mode that text
        /// is what the user sees and also what SelectedDate1 or SelectedDate2 parses.
        /// </summary>
        protected Label LabelForReadOnlyMode1 { get; private set; }
        protected Label LabelForReadOnlyMode2 { get; private set; }
        protected Label LabelBetween { get; private set; }

        [Bindable(true),
         Category("Appearance"),
         DefaultValue("")]
        public DateTime? SelectedDate1
        {
            get
            {
                // In read-only mode the value comes from the label, not a picker. Text that
                // DateTime.TryParse cannot read, such as an empty label, yields null, and the
                // result is only as precise as the text the setter wrote.
                if (ReadOnly)
                {
                    DateTime result;
                    return !DateTime.TryParse(LabelForReadOnlyMode1.Text, out result) ? null : (DateTime?)result;
                }

                // Date and Time read their own pickers; DateTime and any other Mode value fall
                // through to the date-and-time picker.
                switch (Mode)
                {
                    case Modes.Date:
                        return DatePicker1.SelectedDate;

                    case Modes.Time:
                        return TimePicker1.SelectedDate;

                    default:
                        return DateTimePicker1.SelectedDate;
                }
            }
            set
            {
                // Only the picker for the current Mode receives the value, so changing Mode
                // afterwards does not carry it to another mode's picker.
                switch (Mode)
                {
                    case Modes.Date:
                        DatePicker1.SelectedDate = value;
                        break;

                    case Modes.Time:
                        TimePicker1.SelectedDate = value;
                        break;

                    default:
                        DateTimePicker1.SelectedDate = value;
                        break;
                }

                // The label is updated on every set, whatever ReadOnly is, so switching to
                // read-only later still shows the last value; null clears it to an empty string.
                LabelForReadOnlyMode1.Text = !value.HasValue ? "" : value.Value.ToShortDateAndTimeString();
            }
        }

        /// <summary>
        /// Mirrors SelectedDate1 for the end of the range, using LabelForReadOnlyMode2 and the
        /// second set of pickers.
        /// </summary>
        [Bindable(true),
        Category("Appearance"),
        DefaultValue("")]
        public DateTime? SelectedDate2
        {
            get
            {
                if (ReadOnly)
                {
                    DateTime result;
                    return !DateTime.TryParse(LabelForReadOnlyMode2.Text, out result) ? null : (DateTime?)result;
                }

                switch (Mode)
                {
                    case Modes.Date:
                        return DatePicker2.SelectedDate;

                    case Modes.Time:
                        return TimePicker2.SelectedDate;

                    default:
                        return DateTimePicker2.SelectedDate;
                }
            }
            set
            {
                switch (Mode)
                {
                    case Modes.Date:
                        DatePicker2.SelectedDate = value;
                        break;

                    case Modes.Time:
                        TimePicker2.SelectedDate = value;
                        break;

                    default:
                        DateTimePicker2.SelectedDate = value;
                        break;
                }

                LabelForReadOnlyMode2.Text = !value.HasValue ? "" : value.Value.ToShortDateAndTimeString();
            }
        }

        /// <summary>
        /// Gets/sets the mode of the setting
        /// </summary>
        [Bindable(true),
        Category("Behavior"),
        DefaultValue(Modes.Date)]
        public Modes Mode { get; set; }

        #endregion

        /// <summary>
        /// Fills colLabel and colSetting after base.CreateControls. The result is one table row
        /// with three cells: the start picker and its label, a separator, and the end picker and
        /// its label.
        /// </summary>
        protected override void CreateControls()
        {
            base.CreateControls();

            if (CheckableLabel)
            {
                Checkbox = new CheckBox
                               {
                                   Text = CheckableLabelText
                               };
                colLabel.Controls.Add(Checkbox);
            }

            // These literals open and close raw table markup around the added controls, so the
            // order of the Add calls decides which cell each control lands in.
            colSetting.Controls.Add(new Literal { Text = "<table class='table'><tr><td>" });

            // Child IDs derive from the setting's ID: ID Range gives Range_SettingText1 and
            // Range_ReadOnlyLabel1. Date and time pickers are 110 pixels wide, the combined picker
            // 160. An undefined Mode value matches no case, so no start picker is added.
            switch (Mode)
            {
                case Modes.Date:
                    DatePicker1.ID = ID + "_SettingText1";
                    DatePicker1.CssClass = "text";
                    DatePicker1.Width = Unit.Pixel(110);
                    colSetting.Controls.Add(DatePicker1);
                    break;
                case Modes.Time:
                    TimePicker1.ID = ID + "_SettingText1";
                    TimePicker1.CssClass = "text";
                    TimePicker1.Width = Unit.Pixel(110);
                    colSetting.Controls.Add(TimePicker1);
                    break;
                case Modes.DateTime:
                    DateTimePicker1.ID = ID + "_SettingText1";
                    DateTimePicker1.CssClass = "text";
                    DateTimePicker1.Width = Unit.Pixel(160);
                    colSetting.Controls.Add(DateTimePicker1);
                    break;
            }

            //ReadOnly Mode
            LabelForReadOnlyMode1.ID = ID + "_ReadOnlyLabel1";
            colSetting.Controls.Add(LabelForReadOnlyMode1);

            // The middle cell shows the localized separator from GlobalString("@RangeSeparator")
            // and then opens the cell for the end value.
            colSetting.Controls.Add(new Literal { Text = "</td><td class='RangeSeparator'>" + GlobalString("@RangeSeparator") + "</td><td>" });

            switch (Mode)
            {
                case Modes.Date:
                    DatePicker2.ID = ID + "_SettingText2";
                    DatePicker2.CssClass = "text";
                    DatePicker2.Width = Unit.Pixel(110);
                    colSetting.Controls.Add(DatePicker2);
                    break;
                case Modes.Time:
                    TimePicker2.ID = ID + "_SettingText2";
                    TimePicker2.CssClass = "text";
                    TimePicker2.Width = Unit.Pixel(110);
                    colSetting.Controls.Add(TimePicker2);
                    break;
                case Modes.DateTime:
                    DateTimePicker2.ID = ID + "_SettingText2";
                    DateTimePicker2.CssClass = "text";
                    DateTimePicker2.Width = Unit.Pixel(160);
                    colSetting.Controls.Add(DateTimePicker2);
                    break;
            }

            //ReadOnly Mode
            LabelForReadOnlyMode2.ID = ID + "_ReadOnlyLabel2";
            colSetting.Controls.Add(LabelForReadOnlyMode2);

            colSetting.Controls.Add(new Literal { Text = "</td></tr></table>" });
        }

        /// <summary>
        /// Sets Focus to the date control
        /// </summary>
        public override void Focus()
        {
            //Set focus to a control withing the colSetting control
            base.Focus();

            // Only the start picker of the current Mode gets focus.
            switch (Mode)
            {
                case Modes.Date:
                    DatePicker1.Focus();
                    return;
                case Modes.Time:
                    TimePicker1.Focus();
                    return;
                case Modes.DateTime:
                    DateTimePicker1.Focus();
                    return;
            }
        }

        /// <summary>
        /// Checks if a valid date is given
        /// </summary>
        /// <param name="validationGroup">Validation group of controls that should be in Reason</param>
        /// <param name="reason">Out string that will tell if the data is valid or not</param>
        /// <returns></returns>
        public override bool Validate(string validationGroup, out string reason)
        {
            // An out parameter must be assigned before any return, so reason starts empty.
            reason = string.Empty;

            //Read only mode always passes validation
            if (ReadOnly)
                return true;

            //Not in the group we are validating, so we can ignore the the validationControl (which will be null)
            if (!IsInValidationGroup(validationGroup))
                return true;

            //If not visible, then we are assuming they dont have to enter anything
            if (!Visible)
                return true;

            return true;
        }

        /// <summary>
        /// Outputs (renders) the control to an HtmlTextWriter
        /// </summary>
        /// <param name="output">An HtmlTextWriter that represents the output stream to render HTML content on the client.</param>
        protected override void Render(HtmlTextWriter output)
        {
            // The checkbox text is copied again at render so that a CheckableLabelText set after
            // CreateControls still shows; when HasValue is false the earlier text stays.
            if (CheckableLabel && CheckableLabelText.HasValue())
            {
                Checkbox.Text = CheckableLabelText;
            }

            // Visibility is decided at render, so ReadOnly may change any time before output: the
            // pickers show when editable and both labels when read-only. All six pickers are
            // toggled, including those not added for the current Mode.
            DatePicker1.Visible = !ReadOnly;
            TimePicker1.Visible = !ReadOnly;
            DateTimePicker1.Visible = !ReadOnly;

            DatePicker2.Visible = !ReadOnly;
            TimePicker2.Visible = !ReadOnly;
            DateTimePicker2.Visible = !ReadOnly;

            LabelForReadOnlyMode1.Visible = ReadOnly;
            LabelForReadOnlyMode2.Visible = ReadOnly;

            base.Render(output);
        }

        /// <summary>
        /// Required implementation of the abstract BaseSetting. We do not want any client-side modules registered, so nothing happens here.
        /// </summary>
        /// <param name="settings">ValidationSettings control used for dialog validation parameters, callbacks, and other related settings.</param>
        protected override void RegisterClientModules(EvbeDex.HyperControls.ValidationSettings settings)
        {

        }
    }
}
