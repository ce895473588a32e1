/*
 * Wizard that imports IIS sites from a chosen server as new sites. Its five panels (choose server,
 * waiting, select sites, default settings, complete) are shown one at a time: HideTables hides
 * all, and the caller shows one. PopulateSites starts a GatherIISDataThread for the server. If
 * gathering completes within 200 ms, the results are stored in session and the site list is
 * filled; otherwise the waiting panel is shown, and each later postback checks again. The last
 * step checks the site license count. DoAdd then creates a site, an owner user and the site
 * settings for each checked site, and removes them again if a step fails.
 */
using System;
using System.Collections;
using System.ComponentModel;
using EvbeDex.Web.Controls;
using System.Drawing;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using RalveLia.Config;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;
using SSWeb.HelperClasses.Threads;

namespace SSWeb.Admin
{
	public class frmIISImport : SSWeb.HelperClasses.CustomPage
	{
		protected CustomPageTitle Custompagetitle2;
		protected SSWeb.Skins._controls.SkinTextImageButton BeginListButton;
		protected GlobalizedLabel Globalizedlabel11;
		protected System.Web.UI.WebControls.DropDownList lstServers;
		protected System.Web.UI.WebControls.Image WaitingGraphic;
		protected HtmlTable ChooseServerTable;
		protected GlobalizedLabel Globalizedlabel1;
		protected SSWeb.Skins._controls.SkinTextImageButton RefreshButton;
		protected HtmlTable SelectSitesTable;
		protected System.Web.UI.WebControls.CheckBoxList SiteCheckList;
		protected GlobalizedLabel Globalizedlabel2;
		protected GlobalizedLabel Globalizedlabel4;
		protected GlobalizedLabel Globalizedlabel3;
		protected System.Web.UI.WebControls.TextBox AdminUsername;
		protected GlobalizedLabel Globalizedlabel5;
		protected System.Web.UI.WebControls.TextBox AdminPassword;
		protected GlobalizedLabel Globalizedlabel6;
		protected System.Web.UI.WebControls.TextBox SmarterLogDir;
		protected HtmlTable DefaultSettingsTable;
		protected SSWeb.Skins._controls.SkinTextImageButton SelectSitesBack;
		protected SSWeb.Skins._controls.IconBarSeparator SelectSitesBackSep;
		protected SSWeb.Skins._controls.SkinTextImageButton SelectSitesNext;
		protected SSWeb.Skins._controls.SkinTextImageButton DefaultSettingsBack;
		protected SSWeb.Skins._controls.IconBarSeparator IconBarSeparator1;
		protected SSWeb.Skins._controls.SkinTextImageButton DefaultSettingsNext;
		protected GlobalizedLabel Globalizedlabel7;
		protected HtmlTable CompleteTable;
		protected SSWeb.Skins._controls.SkinTextImageButton BackToSitesButton;
		protected HtmlTable WaitingTable;

		#region Constructors
		public frmIISImport()
		{
			// modify to this skin
			SkinPart = "SystemAdmin";
		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e)
		{
			// Set on every request so the waiting panel always points at the current skin's image.
			WaitingGraphic.ImageUrl = Global.SelectedSkinVPath + "Images/Misc/Waiting.gif";

			// Cleared on every request, so an error message lasts only for the response that set
			// it.
			ErrorText="";
			if (!IsPostBack)
			{
				// Defaults are filled only on first load; after that the posted textbox values are
				// kept.
				SmarterLogDir.Text = RalveLia.Config.AppConfigFile.Settings.DefaultSmarterLogDir;
				AdminUsername.Text = "admin";
				AdminPassword.Text = "";
				ShowFirstPage();
			}

			// While the waiting panel is shown, any postback (for example Refresh, whose handler
			// is empty) checks the gathering thread again here.
			if(WaitingTable.Visible)
				PopulateSites();			
		}

		#region Page Control Functions

		private void ShowFirstPage()
		{
			HideTables();
			ChooseServerTable.Visible = true;
			PopulateServers();

			// With one server there is nothing to choose, so the wizard goes straight to the site
			// list and hides the Back button. With no servers, the choose server page stays shown.
			if(lstServers.Items.Count == 1)
			{
				lstServers.SelectedIndex = 0;
				PopulateSites();
				SelectSitesBack.Visible = false;
				SelectSitesBackSep.Visible = false;
			}
		}

		private void PopulateServers()
		{
			lstServers.Items.Clear();
			ConfigServer[] allServers = ConfigServer.GetAll();

			foreach(ConfigServer configServer in allServers)
			{
				lstServers.Items.Add(new ListItem(configServer.Name, configServer.ID.ToString()));
			}
		}

		private void PopulateSites()
		{
			// With no server selected, the redirect restarts the wizard from its first page.
			if(lstServers.SelectedValue == null || lstServers.SelectedValue == "")
			{
				Response.Redirect("frmIISImport.aspx");
			}
			else
			{
                ConfigServer server = ConfigServer.GetOne(Convert.ToInt32(lstServers.SelectedValue));
                // Runs on every poll. The 200 ms pause lets a short gather finish within this
                // request.
                GatherIISDataThread oThread = GatherIISDataThread.GetInstance(server.IP, server.ServiceKey);
                oThread.Start();
                System.Threading.Thread.Sleep(200);
				
                // Only exactly 100 counts as done; the results are then copied into a typed
                // IISData array.
                if (oThread.PercentageDone == 100)
				{
					CurrentIISData = (GatherIISDataThread.IISData[])oThread.results.ToArray(typeof(GatherIISDataThread.IISData));
					FillSiteList();
				}
				else
				{
					HideTables();
					WaitingTable.Visible = true;
				}

			}
		}

		public GatherIISDataThread.IISData[] CurrentIISData
		{
			// The key includes the selected server ID, for example "IISImportResults7", so results
			// for different servers are kept apart. Before any results are stored, the getter
			// returns null.
			get { return (GatherIISDataThread.IISData[]) Session["IISImportResults" + lstServers.SelectedValue]; }
			set { Session["IISImportResults" + lstServers.SelectedValue] = value; }
		}

		private void HideTables()
		{
			ChooseServerTable.Visible = false;
			WaitingTable.Visible = false;
			SelectSitesTable.Visible = false;
			DefaultSettingsTable.Visible = false;
			CompleteTable.Visible = false;
		}

		public void FillSiteList()
		{
			HideTables();
			SelectSitesTable.Visible = true;

			ConfigSite[] allSites = ConfigSite.GetAllForServer(Convert.ToInt32(lstServers.SelectedValue));
			// Maps the log paths of sites already on this server, lowercased with the invariant
			// culture, to their settings. Sites whose settings fail to load are skipped without an
			// error.
			System.Collections.Hashtable existingSites = new System.Collections.Hashtable(allSites.Length);

			ConfigSiteSettings css;
			foreach(ConfigSite configSite in allSites)
			{
				try
				{
					css = configSite.GetSiteSettings();
					existingSites[css.LogFilePath.ToLower(System.Globalization.CultureInfo.InvariantCulture)] = css;
				}
				catch
				{
				}
			}

			SiteCheckList.Items.Clear();
			foreach(GatherIISDataThread.IISData item in CurrentIISData)
			{
				ListItem li = new ListItem(item.SiteName, item.SiteID);
				// An IIS site is pre-checked only if no existing site uses its log path, ignoring
				// case. "C:\Logs\W3SVC1" matches an existing "c:\logs\w3svc1", so that site is
				// left unchecked.
				if (existingSites[item.LogPath.ToLower(System.Globalization.CultureInfo.InvariantCulture)] == null)
					li.Selected = true;
				SiteCheckList.Items.Add(li);
			}
			existingSites.Clear();
		}
		#endregion

		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.BeginListButton.Click += new System.EventHandler(this.BeginListButton_Click);
			this.RefreshButton.Click += new System.EventHandler(this.RefreshButton_Click);
			this.SelectSitesBack.Click += new System.EventHandler(this.SelectSitesBack_Click);
			this.SelectSitesNext.Click += new System.EventHandler(this.SelectSitesNext_Click);
			this.DefaultSettingsBack.Click += new System.EventHandler(this.DefaultSettingsBack_Click);
			this.DefaultSettingsNext.Click += new System.EventHandler(this.DefaultSettingsNext_Click);
			this.Load += new System.EventHandler(this.Page_Load);

		}
		#endregion

        private void BeginListButton_Click(object sender, System.EventArgs e)
        {
            if (lstServers.SelectedValue == null || lstServers.SelectedValue == "")
            {
                Response.Redirect("frmIISImport.aspx");
            }
            else
            {
                ConfigServer server = ConfigServer.GetOne(Convert.ToInt32(lstServers.SelectedValue));
                // Cleared by the same IP that GetInstance is given, before PopulateSites fetches
                // the instance.
                GatherIISDataThread.ClearInstance(server.IP);
                PopulateSites();
            }
        }

		private void RefreshButton_Click(object sender, System.EventArgs e)
		{
		}

		private void SelectSitesBack_Click(object sender, System.EventArgs e)
		{
			ShowFirstPage();
		}

		private void SelectSitesNext_Click(object sender, System.EventArgs e)
		{
			// At least one checked site is needed to go on to the settings page.
			bool isSelected = false;
			foreach(ListItem chosen in SiteCheckList.Items)
				if(chosen.Selected)
					isSelected = true;

			if (!isSelected)
				ErrorText = PageString("ErrorChooseASite");
			else
			{
				HideTables();
				DefaultSettingsTable.Visible = true;
			}
		}

		private void DefaultSettingsBack_Click(object sender, System.EventArgs e)
		{
			HideTables();
			SelectSitesTable.Visible = true;
		}

		private void DefaultSettingsNext_Click(object sender, System.EventArgs e)
		{
			// All three fields must be non-blank after trimming; a password of only spaces counts
			// as empty.
			if(SmarterLogDir.Text.Trim().Length == 0 || AdminUsername.Text.Trim().Length == 0 || AdminPassword.Text.Trim().Length == 0)
				ErrorText = PageString("ErrorPleaseFillOutFields");
			else
			{
                // Counts sites on all servers plus the checked ones. With 8 existing sites, 3
                // checked and a limit of 10, the total is 11, and the whole batch is refused. A
                // limit of -1 means no limit.
                int newSiteCount = RalveLia.Config.ConfigSite.GetAll().Length;
				foreach(ListItem chosen in SiteCheckList.Items)
                    if (chosen.Selected) newSiteCount++;
                    
				if (newSiteCount > Licensing.ProductLicense.SiteLicenses && Licensing.ProductLicense.SiteLicenses != -1)
				    ErrorText = PageString("SiteLimitReached");
				else
				{
                    bool hadErrors = false;
                    // Each checked item is matched by SiteID against the stored results. A failed
                    // import sets hadErrors, but the remaining sites are still tried.
                    foreach (ListItem chosenSite in SiteCheckList.Items)
                    {
                        if (chosenSite.Selected)
                        {
                            GatherIISDataThread.IISData[] AllData = CurrentIISData;
                            foreach (GatherIISDataThread.IISData currentData in AllData)
                            {
                                if (currentData.SiteID == chosenSite.Value && !DoAdd(currentData))
                                    hadErrors = true;
                            }
                        }
                    }
                    if (hadErrors)
                        ErrorText = PageString("ImportErrors") + ErrorText;

                    HideTables();
                    // The complete panel is shown even when some imports failed.
                    CompleteTable.Visible = true;
				}
			}
		}

		private bool DoAdd(GatherIISDataThread.IISData item)
		{
			// Stays 0 if the failure happens before an ID is reserved, in which case the catch has
			// nothing to undo.
			int newID = 0;
            try
            {
                // Order of steps: reserve an ID, save the site, its owner user and its settings,
                // then ask the service to update the site.
                newID = RalveLia.Config.ConfigSite.GetFreeSiteID();
                RalveLia.Config.ConfigSite site = new RalveLia.Config.ConfigSite();
                site.ID = newID;
                site.Name = item.SiteName;
                site.ServerID = Convert.ToInt32(lstServers.SelectedValue);
                site.Save();

                ConfigUser user = new ConfigUser();
                user.FirstName = "";
                user.LastName = "";
                user.UserName = AdminUsername.Text;
                user.SiteID = site.ID;
                user.Password = AdminPassword.Text;
                user.IsSiteOwner = true;
                user.SecurityLevel = "Admin";
                user.Save();

                RalveLia.Config.ConfigSiteSettings css = new RalveLia.Config.ConfigSiteSettings();
                css.SiteID = site.ID;
                css.DomainName = site.Name;
                css.StripAfterSemicolon = false;
                css.ServerID = site.ServerID;
                css.LogFileWildcard = "*.log";
                css.LogFilePath = item.LogPath;
                css.LogFileFormat = "W3Cex";
                css.SmarterLogPath = SmarterLogDir.Text;
                css.LogFileExportPath = "";
                css.LogFileExportPathURL = "";
                css.SmarterLogMaxMonths = 0;
                css.TimeZoneIndex = RalveLia.Config.TimeZoneList.GetDefaultID();
                css.LogMaxDays = 0;
                css.DefaultDocument = item.DefaultDocs;
                css.FtpSettings.Enabled = false;
                css.Save();

                string errorResponse = SSWeb.HelperClasses.ServiceCommunication.UpdateOneSite(css.SiteID);
                // A not-authorized reply only sets a message; the import still counts as
                // successful.
                if (errorResponse == "not authorized")
                    ErrorText = PageString("ErrorNotAuthorized");

                return true;

            }
            catch (Exception)
            {
                // Undoes the user and then the site. Each step has its own try, so a failed
                // cleanup step neither stops the next one nor escapes DoAdd.
                if (newID != 0)
                {                    
                    try
                    {
                        RalveLia.Config.ConfigUser.Delete(newID, AdminUsername.Text);
                    }
                    catch{}
                    try
                    {
                        SSWeb.HelperClasses.ServiceCommunication.ExecuteQueryOnSite(newID.ToString(), "delete from config_sites_no_delete where siteID=" + newID);
                        RalveLia.Config.ConfigSite.Delete(newID);
                    }
                    catch { }
                }
                return false;
            }
		}
	}
}
