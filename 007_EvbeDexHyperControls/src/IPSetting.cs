using System;
using System.Net;
using System.Web.UI;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A textbox that validates a dotted IPv4 address
    /// </summary>
    [ToolboxData("<{0}:IPSetting runat=\"server\" />")]
    public class IPSetting : TextSetting
    {
        public IPSetting()
        {
            Columns = 15;
        }

        protected override void RegisterClientModules(ValidationSettings settings)
        {
            base.RegisterClientModules(settings);
            settings.VMs.Add("vmIP");
        }

        /// <summary>
        /// An empty box passes unless RequiresValue is set; any text must be four dot-separated
        /// parts that parse as an address, as in IPSettingRange.
        /// </summary>
        public override bool Validate(string validationGroup, out string reason)
        {
            reason = string.Empty;
            if (!Visible || ReadOnly || !IsInValidationGroup(validationGroup)) return true;
            if (!base.Validate(validationGroup, out reason)) return false;

            IPAddress address;
            string text = TextBox.Text.Trim();
            if ((RequiresValue || !text.IsNullOrEmpty()) && (text.Split('.').Length != 4 || !IPAddress.TryParse(text, out address)))
            {
                reason = string.Format(GlobalString("@Validation_IP"), GlobalString(LabelResourceID));
                return false;
            }
            return true;
        }
    }
}
