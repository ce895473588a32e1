using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses;

namespace SSWeb.UserControls
{
    public class SiteSeoSearchEngineSettings : System.Web.UI.UserControl
    {
        protected SettingsContainer tblSeoSearchEngines;
        protected CheckBoxListSetting chklistEngines;

        #region Child Control Accessors
        /// <summary>
        /// Gets or sets the ResourceID text for the left column label
        /// </summary>
        public string LeftLabelResourceID
        {
            get { return chklistEngines.LabelResourceID; }
            set { chklistEngines.LabelResourceID = value; }
        }
        #endregion

        /// <summary>
        /// Sets the input bindings and sets up the required parameters
        /// </summary>
        /// <param name="e"></param>
        protected override void OnInit(System.EventArgs e)
        {
            // Map the PageLoad event
            this.Load += new System.EventHandler(Page_Load);
            base.OnInit(e);
        }

        /// <summary>
        /// Handles the Load event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void Page_Load(object sender, System.EventArgs e)
        {
        }

        /// <summary>
        /// Serves as a catchall load from the page that loads all of the server settings for settings used by this user control
        /// </summary>
        /// <param name="serverId"></param>
        /// <param name="siteSettings"></param>
        public void LoadFromSiteSettings(int serverId, ConfigSiteSettings siteSettings)
        {
            PopulateList(serverId);
            // The stored list holds engine ids that are turned off; every listed engine not in it
            // starts checked, so engines added later default to on.
            List<int> disabledEngines = new List<int>(siteSettings.SeoDisabledSearchEngines);
            foreach (ListItem item in chklistEngines.Items)
                item.Selected = !disabledEngines.Any(p => item.Value.EqualsInvariant(p.ToString()));
        }

        /// <summary>
        /// Serves as a catchall load from the page that loads all of the server settings for settings used by this user control
        /// </summary>
        /// <param name="serverId"></param>
        /// <param name="settings"></param>
        public void LoadDefaultSettings(int serverId, ConfigSettings settings)
        {
            PopulateList(serverId);
            List<int> disabledEngines = new List<int>(settings.DefaultSeoDisabledSearchEngines);

            // Handle new search engines that may be added after initial setup.  This will add all engines that are available for this particular server.
            if (disabledEngines.Count == 1 && disabledEngines[0] == -1)
            { 
                // This queries the service a second time, after PopulateList, and keeps the ids of
                // engines off by default.
                disabledEngines = Enumerable.ToList(Enumerable.Select(ServiceCommunication.GetSeoSearchEngines(serverId).Where(s => !s.enabledByDefault), s => s.id));
                foreach (ListItem item in chklistEngines.Items)
                    item.Selected = !disabledEngines.Any(p => item.Value.EqualsInvariant(p.ToString()));
            }
            else
            {
                foreach (ListItem item in chklistEngines.Items)
                    item.Selected = !disabledEngines.Any(p => item.Value.EqualsInvariant(p.ToString()));
            }
        }

        /// <summary>
        /// Catch all save for the settings on this user control
        /// </summary>
        /// <param name="siteSettings"></param>
        public void SetSiteSettings(ConfigSiteSettings siteSettings)
        {
            // Only unchecked engines are stored, so an empty array means every engine is on for
            // this site.
            siteSettings.SeoDisabledSearchEngines = GetUncheckedItems().ToArray();
        }

        /// <summary>
        /// Sets the default settings
        /// </summary>
        /// <param name="serverId"></param>
        /// <param name="settings"></param>
        public void SetDefaultSettings(int serverId, ConfigSettings settings)
        {
            // Saving the unchecked items replaces the -1 marker, after which later engines no
            // longer follow their enabledByDefault flag.
            settings.DefaultSeoDisabledSearchEngines = GetUncheckedItems().ToArray();
        }

        /// <summary>
        /// Gets the search engines needed for the engines for the website
        /// </summary>
        /// <param name="serverId"></param>
        private void PopulateList(int serverId)
        {
            // Engines are sorted by name for display (bound through properties, which the binder
            // reads); binding replaces any items from an earlier load.
            var engines = ServiceCommunication.GetSeoSearchEngines(serverId).OrderBy(p => p.name).Select(p => new { p.id, p.name });
            chklistEngines.Width = new Unit(125, UnitType.Pixel);
            chklistEngines.CheckBoxList.DataTextField = "name";
            chklistEngines.CheckBoxList.DataValueField = "id";
            chklistEngines.CheckBoxList.DataSource = engines;
            chklistEngines.CheckBoxList.DataBind();
        }

        /// <summary>
        /// Returns the enumerated items that are not selected in this control
        /// </summary>
        /// <returns></returns>
        private List<int> GetUncheckedItems()
        {
            List<int> items = new List<int>();
            foreach (var item in chklistEngines.Items.Cast<ListItem>().Where(item => !item.Selected))
            {
                int conversion;
                // Item values that are not integers are skipped rather than failing the save.
                if (int.TryParse(item.Value, out conversion))
                    items.Add(conversion);
            }
            return items;
        }
    }
}
