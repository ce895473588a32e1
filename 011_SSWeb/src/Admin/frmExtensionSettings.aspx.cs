/*
 * Edits four extension lists in the application settings (dynamic pages, downloads, documents and
 * images) as free text. Stored entries such as ".PDF" and ".DOC" are shown as lowercase, dotless,
 * sorted, comma-separated text, here "doc, pdf". Save parses each box back into ".UPPER" entries,
 * assigns the settings back, and then reloads the boxes so they show the normalized form. Reload
 * Defaults only fills the boxes from the default lists, and nothing is stored until Save is
 * clicked.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Utility;
using RalveLia.Config;

namespace SSWeb.Admin
{
    public class frmExtensionSettings : CustomPage
    {
        protected EvbeDex.Web.Controls.ButtonBarIcon btnSave;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnReloadDefaults;
        protected System.Web.UI.UpdatePanel UpdatePanel1;
        protected EvbeDex.HyperControls.SettingsContainer tblAdministraativeEmails;
        protected EvbeDex.HyperControls.MultiLineTextSetting txtDownloads;
        protected EvbeDex.HyperControls.MultiLineTextSetting txtDocuments;
        protected EvbeDex.HyperControls.MultiLineTextSetting txtDynamicPages;
        protected EvbeDex.HyperControls.MultiLineTextSetting txtImages;

        protected override void OnInit(EventArgs e)
        {
            btnSave.Click += btnSave_Click;
            btnReloadDefaults.Click += btnReloadDefaults_Click;
            Load += Page_Load;
            base.OnInit(e);
        }
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
            {
                LoadInfo();
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            Save();
        }
        private void btnReloadDefaults_Click(object sender, EventArgs e)
        {
            // Only the text boxes change here. The settings keep their values until Save writes
            // the boxes back.
            txtDynamicPages.Text = LoadExtensionType(ConfigSettings.LoadDefaultDynamicExtensions());
            txtDownloads.Text = LoadExtensionType(ConfigSettings.LoadDefaultDownloadExtension());
            txtDocuments.Text = LoadExtensionType(ConfigSettings.LoadDefaultDocumentExtensions());
            txtImages.Text = LoadExtensionType(ConfigSettings.LoadDefaultImageExtensions());

            ResultSuccess = PageString("DefaultsLoaded");
        }

        private void LoadInfo()
        {
            try
            {
                ConfigSettings settings = AppConfigFile.Settings;
                txtDynamicPages.Text = LoadExtensionType(settings.DynamicPageExtensions);
                txtDownloads.Text = LoadExtensionType(settings.DownloadExtensions);
                txtDocuments.Text = LoadExtensionType(settings.DocumentExtensions);
                txtImages.Text = LoadExtensionType(settings.ImageExtensions);
            }
            catch
            {
                // Any exception while reading the settings leaves the boxes as they were and shows
                // a load failure.
                ResultFailure = GlobalStrings.Error_LoadingFailed;
            }
        }

        private void Save()
        {
            if (!ValidateSettings())
                return;

            try
            {
                ConfigSettings settings = AppConfigFile.Settings;
                // Each list is cleared and refilled in place on the settings object, which is then
                // assigned back through the AppConfigFile.Settings setter.
                SaveExtensionType(settings.DynamicPageExtensions, txtDynamicPages.Text);
                SaveExtensionType(settings.DownloadExtensions, txtDownloads.Text);
                SaveExtensionType(settings.DocumentExtensions, txtDocuments.Text);
                SaveExtensionType(settings.ImageExtensions, txtImages.Text);

                AppConfigFile.Settings = settings;
                ResultSuccess = GlobalStrings.SettingsSaved;
            }
            catch
            {
                ResultFailure = GlobalStrings.Error_SaveFailed;
            }

            // The boxes are reloaded even after a failure, so they show whatever the settings now
            // hold.
            LoadInfo();
        }

        private void SaveExtensionType(ArrayList list, String newSetting)
        {
            list.Clear();
            list.AddRange(ParseExtensionList(newSetting));
        }

        private string LoadExtensionType(ArrayList list)
        {
            string extensions = "";
            // This sorts the passed list in place, changing the order of the settings' own list,
            // and it sorts before the entries are lowercased.
            list.Sort();

            foreach (string item in list)
            {
                string extension = FormatExtensionString(item);
                if (extension.Length > 0)
                {
                    if (extensions.Length > 0)
                        extensions += ", ";

                    extensions += extension;
                }
            }

            return extensions;
        }

        /// <summary>
        /// Example trace: " *.HTM " becomes "*.htm", then ".htm", then "htm". The inputs "*", "."
        /// and "..." all return an empty string, which callers drop.
        /// </summary>
        private string FormatExtensionString(string ext)
        {
            string cleaned = ext.Trim().ToLowerInvariant();

            while (cleaned.StartsWith("*"))
            {
                if (cleaned.Length <= 1)
                    break;
                cleaned = cleaned.Substring(1);
            }

            while (cleaned.StartsWith(".") && cleaned.Length > 1)
            {
                cleaned = cleaned.Substring(1);
            }

            if (cleaned.Length == 0 || cleaned == "*" || cleaned == ".")
                return "";

            return cleaned;
        }

        private List<string> ParseExtensionList(string newSetting)
        {
            // Carriage returns are not separators, but Trim in FormatExtensionString strips them,
            // so "pdf\r\ndoc" gives ".PDF" and ".DOC". Duplicates are kept, so "pdf, PDF" yields
            // two ".PDF" entries.
            return newSetting.Split(new char[] { '\n', ',', ';', ' ' }, StringSplitOptions.RemoveEmptyEntries)
                              .Select(s => FormatExtensionString(s))
                              .Where(val => val.Length > 0)
                              .Select(val => "." + val.ToUpperInvariant()).ToList();
        }
    }
}
