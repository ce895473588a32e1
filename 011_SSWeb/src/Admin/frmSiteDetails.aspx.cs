/*
 * Shows one site's configuration details and the live status of its log analysis, SEO and site
 * tuning, with menu commands to edit, delete, view stats and impersonate a user. On the first
 * request, DisplayTask fills the tiled panels from stored settings and writes empty placeholders
 * for the live values, and a startup script calls the client-side Update function. UpdateData is a
 * static page method, enabled in OnInit, that asks the site's server for its current status and
 * returns four strings, turning most failures into empty strings. While a site is moving,
 * UpdateData also polls the destination server and, once that server reports no action, commits
 * the move into the stored settings.
 */
namespace SSWeb.Admin
{
	#region Imports
	using System;
	using System.Linq;
	using System.Web;
	using System.Web.Services;
	using System.Web.UI;

	using RalveLia.Config.ConfigFiles;
	using RalveLia.Config.Remoting.Interfaces;
	using RalveLia.Config.Remoting.POCO;
	using RalveLia.Config.Utility.Logging;

	using EvbeDex.Common.IO.Logging;
	using EvbeDex.Common.Utilities.TimeZone;
	using EvbeDex.MasterPages.V5;
	using EvbeDex.Web;
	using EvbeDex.Web.Controls;
	using EvbeDex.Web.WebControls;

	using SSWeb.HelperClasses;
	using SSWeb.HelperClasses.Utility;
	using Log = RalveLia.Config.Utility.Logging.Log;
	#endregion

	/// <summary>
	/// Shows the details and processing status of a single site.
	/// </summary>
	public partial class frmSiteDetails : CustomPage
	{
		#region Event Handlers

		protected override void OnInit(EventArgs e)
		{
			((Inner)this.Master).EnablePageMethods();

			btnDelete.Click += btnDelete_Click;

			base.OnInit(e);

			// The client-side commands are built after base initialization and embed the SiteID
			// query value, which formats as empty text when it is null.
			var url = string.Format("{0}Admin/frmSite.aspx?SiteID={1}", WebPath.VirtualAppPath, TheSiteID);
			btnEdit.ClientSideCommand = "OpenNewMessage('" + url + "', 800, 600, '');";
			// The site's stats in the shell, as its owner; or as a user of the site named in a popup.
			btnViewStats.ClientSideCommand = string.Format("window.top.location.href = '{0}Default.aspx?SiteID={1}'", WebPath.VirtualAppPath, TheSiteID);
			btnImpersonateUser.ClientSideCommand = string.Format("SpawnHyperWindow('{0}Admin/Popups/frmImpersonateUser.aspx?SiteID={1}', 400, 160, null)", WebPath.VirtualAppPath, TheSiteID);
		}

		private void btnDelete_Click(object sender, EventArgs e)
		{
			// The site settings held in session are dropped before the delete popup opens, and
			// UpdateGrid is passed to the popup as its callback.
			Session.Remove("ConfigSiteSession_Settings");
			ScriptManager.RegisterStartupScript(Page, GetType(), "ShowReprocess", string.Format("SpawnHyperWindow(\"{0}Admin/Popups/frmSitesDeleteLogs.aspx?SiteID={1}\", 340, 160, UpdateGrid);", WebPath.VirtualAppPath, TheSiteID), true);
		}

		/// <summary>
		/// The site ID being displayed
		/// </summary>
		protected int? TheSiteID
		{
			get
			{
				// Read from the query string again on every access.
				return Request.QueryInt("SiteID");
			}
		}
		/// <summary>
		/// Handles the Load event of the Page control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.Site;
			if (!IsPostBack)
			{
				// A one-shot flag: the warning is shown on this load, and the flag is removed so
				// it does not appear again.
				if (Session["MRS_Not_Authorized"] != null && (bool)Session["MRS_Not_Authorized"])
				{
					Session.Remove("MRS_Not_Authorized");
					ResultFailure = GlobalStrings.Error_SiteSettingsSavedButMRSNotAuthorized;
				}

				DisplayTask();

				// Runs the client-side Update function once the page has loaded in the browser.
				ScriptManager.RegisterStartupScript(Page, GetType(), "SetData", "Update();", true);
			}
		}
		#endregion

		#region Update Functions
		/// <summary>
		/// Updates the data.
		/// </summary>
		/// <param name="siteId">The site id.</param>
		/// <returns></returns>
		[WebMethod]
		public static object UpdateData(int siteId)
		{
			try
			{
				// The settings, including any move target, come from ConfigSiteSettings, while
				// ConfigSite supplies the server the site is assigned to now.
				var domain = ConfigSiteSettings.GetOne(siteId);
				var server = ConfigServer.GetOne(domain.ServerID);
				var sameOldServer = ConfigSite.GetOne(siteId).GetServer();

				// A site with no assigned server yields four empty strings.
				if (sameOldServer == null || sameOldServer.ID == 0)
				{
					return new { LogActionControl = "", LogSummary = "", SeoSummaryControl = "", TuningSummaryControl = "" };
				}

				var activeService = ServiceCheck.IsServerActive(sameOldServer.ID);
				string logCurrently;
				string logDates = GlobalStrings.None;

				if (domain.LogFileEnabled)
				{
					string curControl;
					if (!activeService)
					{
						curControl = GlobalStrings.NA;
					}
					else
					{
						var errorString = "";
						curControl = GetCurrently(siteId, out errorString);
						// During a move, the destination server is asked for the site's status
						// over TCP remoting on port 50003; any failure here is ignored.
						if (domain.CurrentAction.EqualsInvariant("moving"))
						{
							try
							{
								Log.Move.Add("Site " + domain.DomainName + " is moving.  Checking status");
								ConfigSite destSite = server.GetSites().FirstOrDefault(p => p.ID == domain.SiteID);
								ISiteList objServer = (ISiteList)
									Activator.GetObject(typeof(ISiteList),
									"tcp://" + server.IP + ":50003/SiteList");
								QueryStatusReturn StatusVal;

								using (new RemotingTracker())
								{
									StatusVal = objServer.QueryStatusForSite(server.ServiceKey, domain.SiteID);
								}

								// An empty status from the destination means the move is over. The
								// move fields become the live server, log path and log locations,
								// then the move fields are cleared and the matching ConfigSite is
								// pointed at the new server. Log locations stay unchanged when no
								// move locations were recorded.
								if ("" == StatusVal.Status)
								{
									domain.MoveStatus = StatusVal.MoveStatus;
									domain.CurrentAction = StatusVal.Status;

									domain.MoveDestIP = "";
									domain.ServerID = domain.MoveServerID;
									domain.MoveServerID = 0;

									domain.SmarterLogPath = domain.MoveSmarterLogPath;
									domain.MoveSmarterLogPath = "";

									if (domain.MoveLogLocations.Count > 0)
									{
										domain.LogLocations = new System.Collections.Generic.List<ConfigLogLocation>(domain.MoveLogLocations);
									}
									domain.MoveLogLocations.Clear();
									domain.Save();

									if (destSite != null)
									{
										destSite.ServerID = domain.ServerID;
										destSite.Save();
									}

								}
								else
								{									
									// The site is still moving, so only the reported action and
									// move status are stored.
									domain.CurrentAction = StatusVal.Status;
									domain.MoveStatus = StatusVal.MoveStatus;
									domain.Save();
								}

							}
							catch
							{
							}
						}
						// Error text from GetCurrently is appended below the action text unless it
						// equals "OK".
						if (errorString != "OK")
						{
							curControl = curControl + "<br/>" + errorString;
						}
					}
					logCurrently = curControl;
					try
					{
						if (!activeService)
						{
							logCurrently = GlobalStrings.NA;
						}
						else
						{
							SiteDateInformation datesFromLogs = MiscFunctions.GetStatsDatesCached(siteId);
							// A missing or minimum earliest date leaves the range as none;
							// otherwise both ends are shown as short dates.
							if (datesFromLogs.DateEarliestAvailable.HasValue && datesFromLogs.DateEarliestAvailable != DateTime.MinValue)
							{
								logDates = string.Format(GlobalStrings.DateRangeValue,
									datesFromLogs.DateEarliestAvailable.GetValueOrDefault().ToString("d"),
									datesFromLogs.DateLatestAvailable.GetValueOrDefault().ToString("d"));
							}
						}
					}
					catch
					{
					}
				}
				else
				{
					logCurrently = GlobalStrings.Disabled;
				}

				string seoSummary = "";
				if (domain.SeoEnabled)
				{
					try
					{
						// A failure here leaves the SEO summary empty.
						seoSummary = activeService ? GetSeoStatus(siteId) : GlobalStrings.NA;
					}
					catch
					{
					}
				}
				else
				{
					seoSummary = GlobalStrings.Disabled;
				}

				string siteTuningSummary = "";
				// Tuning counts as enabled only when the flag is set and true.
				if (domain.siteTuning.enabled.HasValue && domain.siteTuning.enabled.Value)
				{
					try
					{
						if (!activeService)
						{
							siteTuningSummary = GlobalStrings.NA;
						}
						else
						{
							siteTuningSummary = GetSiteTuningStatus(ServiceCommunication.GetSiteTuningSetting(siteId).status);
						}

					}
					catch
					{
					}
				}
				else
				{
					siteTuningSummary = GlobalStrings.Disabled;
				}
				return new { LogActionControl = logCurrently, LogSummary = logDates, SeoSummaryControl = seoSummary, TuningSummaryControl = siteTuningSummary };
			}
			catch
			{
				// A failure outside the inner try blocks, such as missing settings, yields four
				// empty strings.
				return new { LogActionControl = "", LogSummary = "", SeoSummaryControl = "", TuningSummaryControl = "" };
			}
		}
		#endregion

		#region Setting Up Tiled Window
		/// <summary>
		/// Displays the task.
		/// </summary>
		private void DisplayTask()
		{
			// A missing SiteID becomes 0 here.
			var domain = ConfigSiteSettings.GetOne(TheSiteID.GetValueOrDefault());
			// A site already deleted has no details: the sites' empty preview instead.
			if (domain == null)
			{
				Response.Redirect("frmEmptyPreviewOuter.aspx?type=sites");
				return;
			}
			var server = ConfigServer.GetOne(domain.ServerID);
			tiledDetails.HeaderText = GlobalStrings.Details;

			tiledDetails.AddSubHeader(GlobalStrings.SiteId, TheSiteID.ToString());
			tiledDetails.AddSubHeader(GlobalStrings.SiteName, domain.DomainName);
			tiledDetails.AddSubHeader(GlobalStrings.DomainUrl, domain.DomainUrl.IsNullOrEmpty() ? GlobalStrings.NA : domain.DomainUrl);
			tiledDetails.AddSubHeader(GlobalStrings.Server, server == null ? GlobalStrings.NA : server.Name);
			tiledDetails.AddSubHeader(GlobalStrings.Status, domain.CurrentAction);
			tiledDetails.AddSubHeader(GlobalStrings.TimeZone, TimeZoneImporter.GetValidTimeZone(domain.TimeZoneIndex, true).DisplayName);

			tiledNotes.HeaderText = GlobalStrings.LogAnalysis;
			// The live values are left as empty elements with ids, so that client-side script can
			// fill them.
			tiledNotes.AddSubHeader(GlobalStrings.Status, "<nobr id='LogImportStatus'></nobr>");
			tiledNotes.AddSubHeader(GlobalStrings.LogsImported, "<nobr id='LogsImported'></nobr>");

			tiledNotes2.HeaderText = GlobalStrings.SEO;
			tiledNotes2.AddSubHeader(GlobalStrings.Status, "<nobr id='SeoStatus'></nobr>");

			tiledNotes3.HeaderText = GlobalStrings.SiteTuning;
			tiledNotes3.AddSubHeader(GlobalStrings.Status, "<nobr id='TuningStatus'></nobr>");
		}
		/// <summary>
		/// Returns the localized text for the site's current action and sets status to its error
		/// text, with line breaks turned into HTML breaks. Falls back to waiting-for-data and OK
		/// when either is empty. Returns server-not-online when the server is inactive or any call
		/// fails, which leaves status empty.
		/// </summary>
		private static string GetCurrently(int siteId, out string status)
		{
			string s = "";
			status = "";
			try
			{
				var sameOldServer = ConfigSite.GetOne(siteId).GetServer();

				if (!ServiceCheck.IsServerActive(sameOldServer.ID))
				{
					return GlobalStrings.ServerNotOnline;
				}

				var objTest = QueryHelperFunctions.GetServerOperationsObject(sameOldServer.IP, -1);
				RalveLia.Config.Remoting.POCO.ServiceCurrentActionInfo act;

				using (new RemotingTracker())
				{
					act = objTest.GetCurrentActionInfoForSite(siteId);
				}

				if (act != null)
				{
					string tmp = act.CurrentAction;
					// The resource key is "@SiteStatus_" plus the action name; for example, an
					// action X reads "@SiteStatus_X", formatted with the action data.
					if (tmp.HasValue())
						s = string.Format(EvbeDex.Common.ResourceManager.GetGlobalResourceString("@SiteStatus_" + tmp), act.CurrentActionData);

					status = act.Errors.Replace("\r\n", "<br><br>");
				}

			}
			catch
			{
				return GlobalStrings.ServerNotOnline;
			}

			if (s.Length == 0)
				s = GlobalStrings.WaitingForData;
			if (status.Length == 0)
				status = GlobalStrings.OK;
			return s;
		}

		/// <summary>
		/// A value of 100 or more reads as waiting for data, 0 or below as queued, and anything
		/// between as a scan percentage; for example, 40 gives the scanning text with 40.
		/// </summary>
		private static string GetSeoStatus(int id)
		{
			int pct = ServiceCommunication.GetSoeProcessingPercent(id);
			if (pct >= 100)
				return GlobalStrings.WaitingForData;
			if (pct <= 0)
				return GlobalStrings.Queued;
			return string.Format(GlobalStrings.ScanningPercent, pct);
		}

		/// <summary>
		/// Maps the tuning status text to a label: the literal "null" means not started, "Queued"
		/// means queued, and any other text is looked up as a global resource prefixed with "@".
		/// </summary>
		private static string GetSiteTuningStatus(string s)
		{
			if (s == "null")
				s = GlobalStrings.SiteTuningNotStarted;
			else if (s == "Queued")
				s = GlobalStrings.TuningQueued;
			else if (s.StartsWith("Scanning"))
			{
				// For example, "Scanning, 3, 10" splits into three trimmed parts and shows 3 and
				// 10; with two or fewer parts, the raw text is returned.
				var parts = s.SplitAndTrim(',');
				if (parts.Count() > 2)
					s = string.Format(GlobalStrings.Scanning, parts[1], parts[2]);
			}
			else
				s = s.Replace(s, EvbeDex.Common.ResourceManager.GetGlobalResourceString("@" + s));
			return s;
		}
		#endregion
	}
}
