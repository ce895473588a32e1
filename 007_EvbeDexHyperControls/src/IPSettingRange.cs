using System;
using System.Net;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// Defines a textbox that validates an ip address range.
    /// </summary>
    public class IPSettingRange : TextSetting
    {
        #region Constructors

        /// <summary>
        /// Instantiates the <see cref="IPSettingRange"/> class.
        /// </summary>
        public IPSettingRange()
        {
            // Both boxes get the same width so the two ends of the range line up.
            Columns = 15;
            TextBox2.Columns = 15;
        }

        #endregion
        #region Members

        /// <summary>
        /// The second textbox to store the value in the range. Switching the two text boxes will effectively change the order of the IPs
        /// </summary>
        public TextBox TextBox2 = new TextBox();

        /// <summary>
        /// The separator between the two boxes.
        /// </summary>
        private LiteralControl _separator = new LiteralControl(" - ");

        #endregion
        #region Properties

        /// <summary>
        /// Gets and sets the range
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Bindable(true)]
        [System.ComponentModel.DefaultValue("")]
        public string Text2
        {
            get
            {
                return TextBox2.Text;
            }
            set
            {
                TextBox2.Text = value;
            }
        }

        #endregion
        #region Methods - Protected

        /// <summary>
        /// Registers the scripts required to properly validate the controls client side
        /// </summary>
        /// <param name="settings">The validation settings</param>
        protected override void RegisterClientModules(ValidationSettings settings)
        {
            base.RegisterClientModules(settings);
            settings.VMs.Add("vmIP");
            settings.VMs.Add("vmIPRange");
            // Passes the second box's client ID to the range module so the client-side check can
            // read the other end of the range.
            settings.VPs["vmIPRange"] = TextBox2.ClientID;
        }

        /// <summary>
        /// Creates the controls
        /// </summary>
        protected override void CreateControls()
        {
            base.CreateControls();
            // The base adds its own controls to the setting cell; clearing it lets the two boxes
            // and the separator be laid out in this order.
            colSetting.Controls.Clear();
            colSetting.Controls.Add(TextBox);
            colSetting.Controls.Add(_separator);
            // The ID is derived from this control's ID, so it must be set before CreateControls
            // runs for the client ID to be stable.
            TextBox2.ID = this.ID + "_SettingText2";
            TextBox2.CssClass = "text";
            colSetting.Controls.Add(TextBox2);
            // The read-only label and the right-hand labels follow the second box, because the cell
            // was cleared above; the base's right label literal is kept so later changes show.
            colSetting.Controls.Add(LabelForReadOnlyMode);
            colSetting.Controls.Add(RightLabelLiteral);
            if (RightLabelResourceID2.HasValue()) colSetting.Controls.Add(new LiteralControl(" " + GlobalString(RightLabelResourceID2)));
        }

        /// <summary>
        /// In read-only mode the second box and the separator are hidden like the first box, and
        /// the read-only label shows both ends of the range.
        /// </summary>
        protected override void Render(HtmlTextWriter output)
        {
            TextBox2.Visible = !ReadOnly;
            _separator.Visible = !ReadOnly;
            if (ReadOnly) LabelForReadOnlyMode.Text = TextBox.Text + _separator.Text + TextBox2.Text;
            base.Render(output);
        }

        #endregion
        #region Methods - Public

        /// <summary>
        /// Reports whether both boxes currently hold a dotted IPv4 address; unlike Validate, an
        /// empty box counts as no address here.
        /// </summary>
        public bool HasIP()
        {
            IPAddress address;
            // Both ends must be dotted quads with exactly four dot-separated parts, so a bare
            // number like "10" that IPAddress.TryParse would accept, or an IPv6 address, makes
            // this return false.
            if (TextBox.Text.Split('.').Length != 4 || !IPAddress.TryParse(TextBox.Text, out address)) return false;
            if (TextBox2.Text.Split('.').Length != 4 || !IPAddress.TryParse(TextBox2.Text, out address)) return false;
            return true;
        }

        /// <summary>
        /// Validates the setting
        /// </summary>
        /// <param name="reason">The reason for the validation failure is any</param>
        /// <returns>True if valid, false otherwise</returns>
        public override bool Validate(string validationGroup, out string reason)
        {
            reason = string.Empty;
            // Hidden, read-only or out-of-group settings always pass, before the base checks run.
            if (!Visible || ReadOnly || !IsInValidationGroup(validationGroup)) return true;
            if (!base.Validate(validationGroup, out reason)) return false;

            IPAddress address;
            // An empty box passes unless RequiresValue is set; any text present must split into
            // exactly four dot parts and parse as an address.
            if ((RequiresValue || !TextBox.Text.IsNullOrEmpty()) && (TextBox.Text.Split('.').Length != 4 || !IPAddress.TryParse(TextBox.Text, out address)))
            {
                reason = string.Format(GlobalString("@Validation_IP"), GlobalString(LabelResourceID));
                return false;
            }

            // The second box uses the same message and label as the first, so the reason text does
            // not say which end of the range failed.
            if ((RequiresValue || !TextBox2.Text.IsNullOrEmpty()) && (TextBox2.Text.Split('.').Length != 4 || !IPAddress.TryParse(TextBox2.Text, out address)))
            {
                reason = string.Format(GlobalString("@Validation_IP"), GlobalString(LabelResourceID));
                return false;
            }
            return true;
        }

        #endregion
    }
}
