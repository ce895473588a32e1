using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.HyperControls
{
    /// <summary>
    /// The table that holds setting rows. Its label column switches are handed to the setting
    /// rows before they render.
    /// </summary>
    [ToolboxData("<{0}:SettingsContainer runat=\"server\"></{0}:SettingsContainer>")]
    public class SettingsContainer : Table
    {
        [Bindable(true), DefaultValue(true), Category("Behavior")]
        public bool ShowLabelColumn
        {
            get { return (bool)(ViewState["ShowLabelColumn"] ?? true); }
            set { ViewState["ShowLabelColumn"] = value; }
        }

        [Bindable(true), DefaultValue(false), Category("Behavior")]
        public bool ShortLabelColumn
        {
            get { return (bool)(ViewState["ShortLabelColumn"] ?? false); }
            set { ViewState["ShortLabelColumn"] = value; }
        }

        protected override void OnInit(EventArgs e)
        {
            if (string.IsNullOrEmpty(CssClass))
                CssClass = "SettingsContainer";
            base.OnInit(e);
        }

        protected override void OnPreRender(EventArgs e)
        {
            foreach (TableRow row in Rows)
            {
                BaseSetting setting = row as BaseSetting;
                // Only a switch turned away from its default is handed on, so a row's own setting
                // stands otherwise.
                if (setting != null && !ShowLabelColumn)
                    setting.ShowLabelColumn = false;
                if (setting != null && ShortLabelColumn)
                    setting.ShortLabelColumn = true;
                if (row is SettingsHeader && !ShowLabelColumn)
                    ((SettingsHeader)row).ShowLabelColumn = false;
            }
            base.OnPreRender(e);
        }
    }
}
