/*
 * Turns TextSetting into a masked password box that the client never treats as optional. It can
 * also be tied to another TextSetting that must hold identical text, as with a confirmation field.
 * Both the client rules and the server Validate find that partner by ID through the parent's
 * FindControl. The two controls must therefore share a parent, and if the lookup fails the match
 * rule is skipped.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Web.UI.WebControls;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// A HyperControls Password setting, which masks the user input on the carat in the password box.
    /// </summary>
    public class PasswordSetting : TextSetting
    {
        public PasswordSetting()
            : base()
        {
            // Setting TextMode here, before CreateControls adds the box, makes it render as a
            // password input.
            TextBox.TextMode = TextBoxMode.Password;
        }

        /// <summary>
        /// Which other setting (field) do we require match to pass, if any
        /// </summary>
        #region bindable properties
        [Bindable(true)]
        [DefaultValue("")]
        #region bindable properties
        [Category("Appearance")]
        #endregion bindable properties
        #endregion bindable properties
        public string RequiredMatchField { get; set; }

        protected override void RegisterClientModules(ValidationSettings settings)
        {
            base.RegisterClientModules(settings);
            // The base adds vmOptional whenever RequiresValue is false; removing it means the
            // client never marks this box optional.
            if (settings.VMs.Contains("vmOptional"))
                settings.VMs.Remove("vmOptional");

            if (RequiredMatchField.HasValue())
            {
                TextSetting ts = Parent.FindControl(RequiredMatchField) as TextSetting;
                if (ts != null)
                {
                    settings.VMs.Add("vmMustMatch");
                    // The message parameter is the partner's localized label, and the field
                    // parameter is its text box client ID, so script can compare the two values.
                    settings.VPs["vmMustMatch"] = GlobalString(ts.LabelResourceID);
                    settings.VPs["vmMustMatchField"] = ts.TextBox.ClientID;
                }
            }
        }

        public override bool Validate(string validationGroup, out string reason)
        {
            reason = String.Empty;
            if (!Visible || ReadOnly || !IsInValidationGroup(validationGroup))
                return true;
            // Base rules (blank, characters, email, length) run first, and their reason is passed
            // back unchanged.
            if (!base.Validate(validationGroup, out reason))
                return false;

            if (RequiredMatchField.HasValue())
            {
                TextSetting ts = Parent.FindControl(RequiredMatchField) as TextSetting;
                if (ts != null)
                {
                    // On a mismatch the result is false and reason keeps the empty value
                    // base.Validate left on success.
                    if (ts.Text != Text)
                    {
                        return false;
                    }
                }
            }

            return true;
        }
    }
}
