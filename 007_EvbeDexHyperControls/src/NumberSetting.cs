/*
 * Numeric text settings that check their text as an integer or a double within optional bounds,
 * both on the server and through client-side validation modules. RegisterClientModules fills a
 * shared ValidationSettings: it adds module names to VMs and stores each module's parameter in VPs
 * under the module name. Validate repeats the same checks on the server and returns a formatted
 * reason. NumberCheckBoxSetting adds a check box to the setting column and can demand a value only
 * while the box is checked, applying that rule before the inherited number checks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.HyperControls
{
	#region NumberSetting
	[ToolboxData("<{0}:NumberSetting runat=\"server\" />")]
	public class NumberSetting : TextSetting
	{
		#region Private variables
		/// <summary>
		/// Int32.MinValue and Int32.MaxValue mean "no bound": RegisterClientModules then adds no
		/// bound module, and in Integer mode the server comparison can never fail on them.
		/// </summary>
		private int _requiredMinValue;
		private int _requiredMaxValue;
		private NumberModes _numberMode;
		#endregion

		#region Public Properties
		[DefaultValue(Int32.MinValue)]
		[Bindable(true)]
		[Category("Appearance")]
		public int RequiredMinValue
		{
			get { return _requiredMinValue; }
			set { _requiredMinValue = value; }
		}

		[DefaultValue(Int32.MaxValue)]
		[Bindable(true)]
		[Category("Appearance")]
		public int RequiredMaxValue
		{
			get { return _requiredMaxValue; }
			set { _requiredMaxValue = value; }
		}

		public enum NumberModes
		{
			Integer,
			Double,
		}

		[Bindable(true)]
		[Category("Behavior")]
		[DefaultValue(NumberModes.Integer)]
		public NumberModes NumberMode
		{
			get { return _numberMode; }
			set { _numberMode = value; }
		}
		#endregion

		#region Constructors
		/// <summary>
		/// The defaults make the field required, unbounded and integer, with a three-column text
		/// box.
		/// </summary>
		public NumberSetting()
		{
			RequiresValue = true;
			RequiredMinValue = Int32.MinValue;
			RequiredMaxValue = Int32.MaxValue;
			NumberMode = NumberModes.Integer;
			Columns = 3;
		}
		#endregion

		#region Convenience Properties
		/// <summary>
		/// Returns null if no value present.
		/// Set the value by assigning an int.
		/// </summary>
		public int? IntegerValue
		{
			get
			{
				int retVal;
				// Any text that Int32.TryParse rejects, such as "" or "1.5", yields null instead
				// of throwing.
				if (Int32.TryParse(Text, out retVal))
					return retVal;
				else
					return null;
			}
			// Assigning null stores an empty string, since a null Nullable<int> formats as "".
			set { Text = value.ToString(); }
		}

		/// <summary>
		/// Returns null if no value present.
		/// Set the value by assigning a double.
		/// </summary>
		public double? DoubleValue
		{
			get
			{
				double retVal;
				// Double.TryParse uses the current culture, so the accepted decimal separator
				// depends on it.
				if (Double.TryParse(Text, out retVal))
					return retVal;
				else
					return null;
			}
			set { Text = value.ToString(); }
		}
		#endregion

		#region Overridden Members
		protected override void RegisterClientModules(ValidationSettings settings)
		{
			base.RegisterClientModules(settings);
			
			// If the base registered the not-blank module, it is removed so that the number
			// modules below govern the client check.
			if (settings.VMs.Contains("vmNotBlank"))
				settings.VMs.Remove("vmNotBlank");
			
			if (NumberMode == NumberModes.Integer)
				settings.VMs.Add("vmNumber");
			else if (NumberMode == NumberModes.Double)
				settings.VMs.Add("vmFloat");

			// For example, a minimum of 5 adds vmNumberGreater with the parameter 5, while the
			// sentinel values add nothing.
			if (RequiredMinValue != Int32.MinValue)
			{
				settings.VMs.Add("vmNumberGreater");
				settings.VPs["vmNumberGreater"] = RequiredMinValue;
			}

			if (RequiredMaxValue != Int32.MaxValue)
			{
				settings.VMs.Add("vmNumberLess");
				settings.VPs["vmNumberLess"] = RequiredMaxValue;
			}
		}

		public override bool Validate(string validationGroup, out string reason)
		{
			reason = String.Empty;
			// Hidden, read-only or other-group settings pass at once with an empty reason.
			if (!Visible || ReadOnly || !IsInValidationGroup(validationGroup))
				return true;

			// The inherited text checks run first, and their reason is passed through unchanged.
			if (!base.Validate(validationGroup, out reason))
				return false;

			if (NumberMode == NumberModes.Integer)
			{
				int val;
				// This reads TextBox.Text directly. For example, with min 1 and max 10, the text
				// "12" parses, exceeds 10, and fails with the less-than message formatted with 10.
				if (!Int32.TryParse(TextBox.Text, out val))
				{
					reason = String.Format(GlobalString("@Validation_Number"), GlobalString(LabelResourceID));
					return false;
				}

				if (val > RequiredMaxValue)
				{
					reason = String.Format(GlobalString("@Validation_NumberLessThan"), GlobalString(LabelResourceID), RequiredMaxValue);
					return false;
				}

				if (val < RequiredMinValue)
				{
					reason = String.Format(GlobalString("@Validation_NumberGreaterThan"), GlobalString(LabelResourceID), RequiredMinValue);
					return false;
				}
			}
			else if (NumberMode == NumberModes.Double)
			{
				double val;
				if (!Double.TryParse(TextBox.Text, out val))
				{
					reason = String.Format(GlobalString("@Validation_Number"), GlobalString(LabelResourceID));
					return false;
				}
				
				// Doubles are compared against the same int bounds widened to double, so in this
				// mode the text "3e9" fails even with the default maximum.
				if (val > RequiredMaxValue)
				{
					reason = String.Format(GlobalString("@Validation_NumberLessThan"), GlobalString(LabelResourceID), RequiredMaxValue);
					return false;
				}

				if (val < RequiredMinValue)
				{
					reason = String.Format(GlobalString("@Validation_NumberGreaterThan"), GlobalString(LabelResourceID), RequiredMinValue);
					return false;
				}
			}

			return true;
		}
		#endregion
	}
	#endregion

	#region NumberCheckBoxSetting
	public class NumberCheckBoxSetting : NumberSetting
	{
		#region Private variables
		private CheckBox _checkbox;
		private string _checkBoxResourceID;
		private bool _requireValueIfChecked;
		#endregion

		#region Public Properties
		public CheckBox CheckBox
		{
			get { return _checkbox; }
			set { _checkbox = value; }
		}

		[Bindable(true)]
		[Category("Behavior")]
		[DefaultValue("")]
		public string CheckBoxResourceID
		{
			get { return _checkBoxResourceID; }
			set { _checkBoxResourceID = value; }
		}

		[Bindable(true)]
		[Category("Behavior")]
		[DefaultValue("")]
		public bool RequireValueIfChecked
		{
			get { return _requireValueIfChecked; }
			set { _requireValueIfChecked = value; }
		}
		#endregion

		#region Constructors
		public NumberCheckBoxSetting()
		{
			// The check box is created here so that Checked can be read or set before
			// CreateControls runs.
			CheckBox = new CheckBox();
		}
		#endregion

		#region Convenience Properties
		[Bindable(true)]
		[Category("Appearance")]
		[DefaultValue("")]
		public bool Checked
		{
			get { return CheckBox.Checked; }
			set { CheckBox.Checked = value; }
		}
		#endregion

		#region Overriden Members
		protected override void CreateControls()
		{
			base.CreateControls();

			// The label is looked up as a resource ID, and the box is appended to the setting
			// column after the base controls.
			CheckBox.Text = GlobalString(CheckBoxResourceID);
			colSetting.Controls.Add(CheckBox);
		}

		protected override void RegisterClientModules(ValidationSettings settings)
		{
			base.RegisterClientModules(settings);

			if (RequireValueIfChecked)
				settings.VMs.Add("vmRequiredIfChecked");

			// The check box client ID is always passed, whether or not vmRequiredIfChecked was
			// registered.
			settings.VPs["vmRequiredCheckbox"] = CheckBox.ClientID;
		}

		public override bool Validate(string validationGroup, out string reason)
		{
			reason = String.Empty;
			if (!Visible || ReadOnly || !IsInValidationGroup(validationGroup))
				return true;

			// This runs before the inherited checks: a checked box with empty text fails with its
			// own message.
			if (RequireValueIfChecked && CheckBox.Checked && TextBox.Text.IsNullOrEmpty())
			{
				reason = String.Format(GlobalString("@Validation_RequireValueIfChecked"), GlobalString(LabelResourceID));
				return false;
			}

			// Empty text skips the number checks only when RequiresValue was cleared, because the
			// NumberSetting constructor sets it to true. Otherwise empty text falls through to
			// base.Validate.
			if (RequireValueIfChecked && !RequiresValue && TextBox.Text.IsNullOrEmpty())
				return true;

			if (!base.Validate(validationGroup, out reason))
				return false;

			return true;
		}
		#endregion
	}
	#endregion
}
