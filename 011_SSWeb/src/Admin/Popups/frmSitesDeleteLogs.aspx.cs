/*
 * Confirmation popup that deletes one or more sites listed in the SiteId query string. Page_Load
 * redirects when that list is missing and shows how many entries it holds. The OK handler deletes
 * each site on its server and in configuration. It then sets a session flag and tells the parent
 * page to refresh its grid and close the popup.
 */
#region Using Directives

using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;
using System;
using System.Web.UI;
#endregion

namespace SSWeb.Admin.Popups
{
	public partial class frmSitesDeleteLogs : CustomPage
	{
		#region Methods (3) 
		#region Constructors (1) 

		// OnInit
		protected override void OnInit(EventArgs e)
		{
			btnOk.Click += OKButton_Click;
			Load += Page_Load;
			base.OnInit(e);
		}
		#endregion Constructors 

		#region Event Handlers (2) 

		// OKButton_Click
		private void OKButton_Click(object sender, EventArgs e)
		{
			// Entries that don't parse as integers are skipped, and a site is skipped without any
			// message when its server is not active.
			foreach (string siteIdStr in (Request.QueryString["SiteId"] ?? "").Split(','))
			{
				int siteId;
				if (Int32.TryParse(siteIdStr, out siteId))
				{
					// Only sites whose server is online are removed
					ConfigServer server = ConfigSite.GetOne(siteId).GetServer();
					if (ServiceCheck.IsServerActive(server.ID))
					{
						try
						{
							// The steps run in order, and the configuration record is removed
							// last, only after the remote delete returns; an exception at any step
							// skips the rest for that site and sets the error text, and the loop
							// moves on to the next site.
							ServiceCommunication.DeleteSeoSettings(siteId);
							ServiceCommunication.DeleteSiteTuningSetting(siteId);
							var remoting = QueryHelperFunctions.GetServerOperationsObject(server.IP, -1);
							using (new EvbeDex.Common.IO.Logging.RemotingTracker())
							{
								remoting.DeleteSite(siteId, chkRemoveLogs.Checked);
							}
							RalveLia.Config.ConfigSite.Delete(siteId);
						}
						catch (Exception ex)
						{
							Log.SSWeb.AddException(ex, EvbeDex.Common.Logging.LogLevels.Error);
							ResultFailure = GlobalStrings.ErrorDeletingSite;
						}
					}
				}
			}
			// These run even when some deletes failed or were skipped.
			Session["SitesViewDeleteClicked"] = true;
			ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "top.UpdateGrid(); ClosePopup();", true);
		}

		// Page_Load
		/// <summary>
		/// Verifies the parameter is appropriate and sets the initial
		/// values on the form.
		/// </summary>
		/// <param name="sender">Caller</param>
		/// <param name="e">Args</param>
		private void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.Message;
			if (!Request.QueryString["SiteID"].HasValueTrimmed())
			{
				Response.Redirect("~/Default.aspx");
			}
			if (!IsPostBack)
			{
				// Empty entries are dropped, so "4,7," counts as 2; entries that are not numbers
				// are still counted here.
				int selectedCount = (Request.QueryString["SiteID"] ?? "").Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Length;

				lblNoteText.Text = String.Format(GlobalStrings.GenericDelete, selectedCount);
			}
		}
		#endregion Event Handlers 
		#endregion Methods 
	}
}
