using System;
using System.Reflection;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace EvbeDex.Web
{
    /// <summary>
    /// Base of the application's pages: the result texts the master page shows, the settings
    /// validation, and small helpers for the page head and lists.
    /// </summary>
    public partial class CustomPageBase : Page
    {
        public const string GLOBAL_OK = "@OK";
        public const string GLOBAL_SettingsSaved = "@SettingsSaved";
        public const string GLOBAL_DeleteLower = "@DeleteLower";

        /// <summary>
        /// Message shown as the result of a successful action.
        /// </summary>
        public string ResultSuccess { get; set; }

        /// <summary>
        /// Message shown as the result of a failed action.
        /// </summary>
        public string ResultFailure { get; set; }

        /// <summary>
        /// CSS class of the success message box.
        /// </summary>
        public string ResultSuccessClass { get; set; }

        /// <summary>
        /// Error text of the page, shown by the older pages in their own error area.
        /// </summary>
        public string ErrorText { get; set; }

        /// <summary>
        /// Name of the skin part the page belongs to, e.g. "SystemAdmin" or "Standard".
        /// </summary>
        public string SkinPart { get; set; }

        /// <summary>
        /// The site name shown in the title of site pages.
        /// </summary>
        public string DomainTitle { get; set; }

        /// <summary>
        /// Whether the page's grid shows its footer row.
        /// </summary>
        public bool ShowGridFooter { get; set; }

        public CustomPageBase()
        {
            ResultSuccess = string.Empty;
            ResultFailure = string.Empty;
            ResultSuccessClass = string.Empty;
            ErrorText = string.Empty;
            SkinPart = string.Empty;
            DomainTitle = string.Empty;
        }

        /// <summary>
        /// Runs the page's validators and validates every setting control; the first failing
        /// setting gets the focus and its reason becomes ResultFailure. Setting controls (of
        /// EvbeDex.HyperControls, which builds on this assembly) are known by their
        /// Validate(string, out string) method.
        /// </summary>
        public bool ValidateSettings()
        {
            Validate();
            bool valid = IsValid;
            foreach (Control setting in FindSettings(this))
            {
                MethodInfo validate = setting.GetType().GetMethod("Validate", new[] { typeof(string), typeof(string).MakeByRefType() });
                object[] args = { string.Empty, null };
                if ((bool)validate.Invoke(setting, args))
                    continue;
                // RecentlyValidated makes the setting switch the client to the tab it is on.
                FieldInfo recent = setting.GetType().GetField("RecentlyValidated");
                if (recent != null)
                    recent.SetValue(setting, true);
                if (valid)
                {
                    setting.Focus();
                    if (!string.IsNullOrEmpty((string)args[1]))
                        ResultFailure = (string)args[1];
                }
                valid = false;
            }
            return valid;
        }

        /// <summary>
        /// ValidateSettings for popups: when it fails, the popup is resized to fit the message.
        /// </summary>
        public bool ValidateSettingsAndResize()
        {
            if (ValidateSettings())
                return true;
            ScriptManager.RegisterStartupScript(this, GetType(), "Resize", "if (document.ResizeEvent) document.ResizeEvent();\r\n", true);
            return false;
        }

        private static System.Collections.Generic.IEnumerable<Control> FindSettings(Control parent)
        {
            foreach (Control child in parent.Controls)
            {
                if (child.Visible && child.GetType().GetMethod("Validate", new[] { typeof(string), typeof(string).MakeByRefType() }) != null)
                    yield return child;
                foreach (Control c in FindSettings(child))
                    yield return c;
            }
        }

        /// <summary>
        /// Selects the list item with the given value; false when there is none.
        /// </summary>
        public bool SetListValue(ListControl list, string value)
        {
            ListItem item = list.Items.FindByValue(value ?? string.Empty);
            if (item == null)
                return false;
            list.ClearSelection();
            item.Selected = true;
            return true;
        }

        /// <summary>
        /// Adds markup, such as a link or script element, to the page head.
        /// </summary>
        public void AddHeadItem(string html)
        {
            if (Header != null)
                Header.Controls.Add(new LiteralControl(html));
            else
                ClientScript.RegisterClientScriptBlock(GetType(), "head:" + html, html, false);
        }

        /// <summary>
        /// Adds to the head the SVG viewer object that older browsers need to show SVG charts.
        /// </summary>
        public void RegisterSVGBlock()
        {
            if (Items["SVGBlock"] != null)
                return;
            Items["SVGBlock"] = true;
            AddHeadItem("<object id=\"AdobeSVG\" classid=\"clsid:78156a80-c6a1-4bbf-8e6a-3cd390eeb4e2\"></object><?import namespace=\"svg\" implementation=\"#AdobeSVG\"?>");
        }
    }
}
