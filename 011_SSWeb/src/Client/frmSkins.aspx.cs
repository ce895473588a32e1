/*
 * Lets a domain admin choose the site skin and whether users may override it. Non-admins are
 * redirected away; on first load the list gets a server-default entry plus the skins from SkinXml,
 * and the stored skin is selected. Saving writes the site settings or the user's skin, and a
 * changed skin sets a cookie, clears the session theme and refreshes the page.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using EvbeDex.Web.WebControls;
using SSWeb.HelperClasses;
using static SSWeb.HelperClasses.Authentication;

namespace SSWeb.Client
{
    public partial class frmSkins : CustomPage
    {
        protected override void OnInit(EventArgs e)
        {
            btnSave.Click += btnSave_Click;
            Load += frmSkins_Load;
            base.OnInit(e);
        }

        private void frmSkins_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.Skins;

            // Any level other than DomainAdmin is sent to Default.aspx, and Redirect(string) ends
            // the response, so the rest of Load runs only for admins.
            if (ActiveAccount.SecurityLevel != AuthenticationSecurityLevel.DomainAdmin)
                Response.Redirect("~/Default.aspx");

            if (!IsPostBack)
            {

                var updateSection = Request.QueryBool("updateSection");
                // QueryBool gives a nullable, so a missing value counts as false; only true asks
                // the parent frame to refresh its UserSettings section.
                if(updateSection.HasValue && updateSection.Value == true)
                {
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(), "UpdateSectionSettings", "parent.UpdateSection('UserSettings');", true);
                }
                LoadSkins();
            }
        }

        private void LoadSkins()
        {
            lstSkins.Items.Add(Strings.Client.frmSkins.UseServerDefault, "Use Server Default");
            var ver = SkinXml.GetSTIF3Skins();
            foreach (var item in ver)
            {
                lstSkins.Items.Add(item, item);
            }

            string currentSkin;
            if (ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin)
            {
                var config = CurrentSite.GetSiteSettings();
                currentSkin = config.Skin;
                chkEnable.Checked = config.AllowSkinOverrideByUser;
            }
            else
            {
                currentSkin = CurrentUser.Skin;
                chkEnable.Visible = false;
            }
            lstSkins.DropDownList.SelectValue(currentSkin);
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // chkEnable is hidden only in the non-admin branch of LoadSkins, so its visibility
            // picks the site store or the user store.
            var skinChanged = chkEnable.Visible ? SaveSiteAdminSkinSetting() : SaveSiteUserSkinSetting();
            ResultSuccess = GlobalStrings.SettingsSaved;
            //check whether skin has changed and reload the page
            if (skinChanged)
            {
                // The cookie keeps the chosen skin for ten days from now, and the cached session
                // theme is removed.
                Response.Cookies.Add(new System.Web.HttpCookie("SS4Skin", lstSkins.SelectedItem.Value) { Expires = DateTime.Now.AddDays(10) });
                Session["Theme"] = null;
                ScriptManager.RegisterStartupScript(Page, GetType(), "bs2do", "refresh();", true);
            }
        }

        private bool SaveSiteAdminSkinSetting()
        {
            var config = CurrentSite.GetSiteSettings();
            // This comparison must run before the assignment below; if the order were swapped, the
            // result would always be false.
            var returnVal = !config.Skin.EqualsInvariant(lstSkins.SelectedValue);
            config.Skin = lstSkins.SelectedItem.Value;
            config.AllowSkinOverrideByUser = chkEnable.Checked;
            config.Save();
            return returnVal;
        }

        private bool SaveSiteUserSkinSetting()
        {
            var returnVal = !CurrentUser.Skin.EqualsInvariant(lstSkins.SelectedValue);
            CurrentUser.Skin = lstSkins.SelectedItem.Value;
            CurrentUser.Save();
            return returnVal;
        }
    }
}
