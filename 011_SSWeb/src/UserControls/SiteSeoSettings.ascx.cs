using System;
using RalveLia.Config.ConfigFiles;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses.Licensing;

namespace SSWeb.UserControls
{
    public class SiteSeoSettings : System.Web.UI.UserControl
    {
        protected SettingsContainer tblSEO;
        protected NumberSetting txtSeoMaxCampaigns;
        protected NumberSetting txtSeoMaxKeywords;
        protected NumberSetting txtSeoMaxCompetitors;
        protected NumberSetting txtSeoMaxRanking;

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
            // Allow the campaign settings to be changed for paid but not for free
            txtSeoMaxCampaigns.ReadOnly = LicensingHelper.IsFree;
        }

        /// <summary>
        /// Serves as a catchall load from the page that loads all of the server settings for settings used by this user control
        /// </summary>
        /// <param name="siteSettings"></param>
        public void LoadFromSiteSettings(ConfigSiteSettings siteSettings)
        {
            txtSeoMaxCampaigns.Text = siteSettings.SeoMaxCampaigns.ToString();
            txtSeoMaxCompetitors.Text = siteSettings.SeoMaxCompetitors.ToString();
            txtSeoMaxKeywords.Text = siteSettings.SeoMaxKeywords.ToString();
            txtSeoMaxRanking.Text = siteSettings.SeoMaxRankingToRetrieve.ToString();
        }

        /// <summary>
        /// Serves as a catchall load from the page that loads all of the server settings for settings used by this user control
        /// </summary>
        /// <param name="settings"></param>
        public void LoadDefaultSettings(ConfigSettings settings)
        {
            txtSeoMaxCampaigns.Text = settings.DefaultSeoMaxCampaigns.ToString();
            txtSeoMaxCompetitors.Text = settings.DefaultSeoMaxCompetitors.ToString();
            txtSeoMaxKeywords.Text = settings.DefaultSeoMaxKeywords.ToString();
            txtSeoMaxRanking.Text = settings.DefaultSeoMaxRankingToRetrieve.ToString();
        }

        /// <summary>
        /// Catch all save for the settings on this user control
        /// </summary>
        /// <param name="siteSettings"></param>
        public void SetSiteSettings(ConfigSiteSettings siteSettings)
        {
            // Under a free license the campaign count is never written back, keeping the stored
            // value whatever the locked field shows.
            if (!LicensingHelper.IsFree)
                siteSettings.SeoMaxCampaigns = int.Parse(txtSeoMaxCampaigns.Text);
            // int.Parse throws on empty or non-numeric text, so these fields must already hold
            // whole numbers before saving.
            siteSettings.SeoMaxCompetitors = int.Parse(txtSeoMaxCompetitors.Text);
            siteSettings.SeoMaxKeywords = int.Parse(txtSeoMaxKeywords.Text);
            siteSettings.SeoMaxRankingToRetrieve = int.Parse(txtSeoMaxRanking.Text);
        }

        /// <summary>
        /// Sets the default settings on the form
        /// </summary>
        /// <param name="settings"></param>
        public void SetDefaultSettings(ConfigSettings settings)
        {
            // Same license rule as the site save: the default campaign count only changes on a
            // paid license.
            if (!LicensingHelper.IsFree)
                settings.DefaultSeoMaxCampaigns = int.Parse(txtSeoMaxCampaigns.Text);
            // Non-numeric text throws here as in the site save; no range check is made on the
            // values.
            settings.DefaultSeoMaxCompetitors = int.Parse(txtSeoMaxCompetitors.Text);
            settings.DefaultSeoMaxKeywords = int.Parse(txtSeoMaxKeywords.Text);
            settings.DefaultSeoMaxRankingToRetrieve = int.Parse(txtSeoMaxRanking.Text);
        }
    }
}
