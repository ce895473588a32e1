/*
 * Walks every site on one server, every user on each site and every scheduled report of each user,
 * and emails each report whose daily, weekly or monthly period has turned over in the site's time
 * zone. Start calls CheckReportsServer, which sorts the sites and calls CheckReportsSite for each.
 * CheckReportsSite loads the site's time zone and calls CheckReportsUser per user, which calls
 * CheckScheduledReport per schedule to decide whether to send through SendRpt. SendRpt builds
 * custom or standard report request data and passes it, with an account made from the stored user,
 * to EmailReportSender. Custom schedules whose report no longer exists collect in the shared
 * ReportsToRemove list and are dropped from the user after its loop, and a failed server ping
 * after any user ends the whole run with false.
 */
using System.Collections;
using System;
using System.Collections.Generic;
using EvbeDex.Common;
using EvbeDex.Common.Utilities.TimeZone;
using System.Threading;
using System.Web.Services.Protocols;
using RalveLia.Config;
using RalveLia.Data;
using RalveLia.Config.Extensions;
using RalveLia.Config.Linking;
using RalveLia.Config.V2;
using RalveLia.Config.V3;
using RalveLia.Data.Dac;
using shortcuts=RalveLia.Data.Dac.shortcuts;
using System.Web;
using System.Web.UI;
using SSWeb.HelperClasses.Utility;
using TimeZoneInfo = EvbeDex.Common.Utilities.TimeZone.TimeZoneInfo;

namespace SSWeb.HelperClasses
{
	public class ProcessEmailReports
	{
		public ProcessEmailReports()
		{
		}

		/// <summary>
		/// Returns false when a server-level exception is caught or a ping of the server fails
		/// during processing; otherwise true.
		/// </summary>
		public bool Start(int serverID)
		{
			return CheckReportsServer(serverID);
		}

        /// <summary>
        /// Holds the schedules SendRpt found pointing at a custom report the user no longer has; it
        /// is cleared before and after each user, so it only holds entries for the user being
        /// processed.
        /// </summary>
        private ArrayList ReportsToRemove = new ArrayList();

		public SortedList errors;
		/// <summary>
		/// Must be set before Start, because SendRpt hands it to every EmailReportSender it
		/// creates.
		/// </summary>
		public Page thisPage;
		
		/// <summary>
		/// Sites run in the order SiteIDComparer gives; the first false from CheckReportsSite ends
		/// the run with false and skips the remaining sites.
		/// </summary>
		public bool CheckReportsServer(int serverID)
		{
            ConfigSettings cfg = AppConfigFile.Settings;

            try
            {
                //log it if necessary
                Log.Trace(string.Format("** SERVER: {0} **", serverID), "EmailReports_bigpicture.log", TraceLevelTypes.ExceptionsOnly);
                Log.Trace(string.Format("** SERVER: {0} **", serverID), "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);

                //get the sites, sort them, and process each one
                ConfigSite[] allSitesCfg = ConfigSite.GetAllForServer(serverID);
                Array.Sort(allSitesCfg, new SiteIDComparer());
                
                foreach (ConfigSite siteCfg in allSitesCfg)
                {
                    if (!CheckReportsSite(cfg, serverID, siteCfg))
                        return false;
                }
            }
            catch (ThreadAbortException)
            {
                // A thread abort is only logged here; the runtime raises it again when this catch
                // block ends, so the DONE trace and return below are not reached.
                Log.Trace("Exception: ThreadAbortException", "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
            }
            catch (Exception ex)
            {
                //log it if necessary
                Log.Trace(ex.ToString(), "EmailReports_bigpicture.log", TraceLevelTypes.ExceptionsOnly);
                Log.Trace(ex.ToString(), "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);

                Log.Trace("   ~~ ERROR: " + ex.ToString(), "EmailReports.log");

                // An error email goes out only when error emails are enabled and a problem address
                // is set.
                if (cfg.EmailReportsSendErrorEmails && cfg.ProblemEmailAddress != "")
                    GEN_Functions.SendErrorEmail("Email Report Error", ex.Message, "");

                return false;
            }

            Log.Trace(string.Format("   DONE WITH SERVER: {0} ", serverID), "EmailReports_bigpicture.log", TraceLevelTypes.ExceptionsOnly);
            return true;
		}

		/// <summary>
		/// An exception for the site is logged and emailed but still returns true, so one broken
		/// site does not stop the others; only a false from CheckReportsUser, which comes from a
		/// failed ping, returns false.
		/// </summary>
		public bool CheckReportsSite(ConfigSettings settings, int serverID, ConfigSite site)
		{
            try
            {
                ConfigSiteSettings siteSettings = ConfigSiteSettings.GetOne(site.ID);
                // All users of the site share this time zone, which decides when each of their
                // scheduled reports is due.
                TimeZoneInfo tz = TimeZoneImporter.GetValidTimeZone(siteSettings.TimeZoneIndex, true);
                ConfigUser[] allUsers = ConfigUser.GetAllForSite(site.ID);

                Log.Trace(string.Format("SITE: {0}", site.ID), "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);

                foreach (ConfigUser u in allUsers)
                {
                    if (!CheckReportsUser(settings, serverID, site, u, tz))
                        return false;
                }
            }
            catch (ThreadAbortException)
            {
                Log.Trace("Exception: ThreadAbortException", "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
            }
            catch (Exception ex)
            {
                //log it if necessary
                Log.Trace(ex.ToString(), "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);

                // The inner exception is appended and <br> tags become line breaks so the text
                // reads as plain lines in the log and the email.
                string errorMessage = ex.ToString();
                if (ex.InnerException != null)
                    errorMessage += "\r\n" + ex.InnerException.ToString();

                errorMessage = errorMessage.Replace("<br>", "\r\n");

                Log.Trace("     - Site:" + site.ID + " EXCEPTION\r\n=========================\r\n" + errorMessage + "\r\n=========================", "EmailReports.log");

                if (settings.EmailReportsSendErrorEmails && settings.ProblemEmailAddress != "")
                    GEN_Functions.SendErrorEmail("Email Report Error - " + site.ID, errorMessage, site.ID.ToString());
            }

            return true;
		}

		/// <summary>
		/// Returns false only when the server stops answering a ping after this user's reports are
		/// handled, which makes CheckReportsSite and CheckReportsServer stop the run.
		/// </summary>
		public bool CheckReportsUser(ConfigSettings settings, int serverID, ConfigSite site, ConfigUser user, TimeZoneInfo tz)
		{
		    bool updated = false;

			//log it if necessary
			ReportsToRemove.Clear();
			Log.Trace(string.Format("-- USER: {0} (Current Date: {1})", user.UserName, tz.ConvertFromUtc(DateTime.UtcNow)), "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);

			// Schedule Reports Section for User
			foreach (ConfigScheduledReport sr in user.ScheduledReports)
			{
				// A true result means a report was sent and its DateLastSentUTC moved forward, so
				// the user is saved right away, once per sent report.
				if (CheckScheduledReport(settings, serverID, site, user, tz, sr))
				{
				    Log.Trace("  -- System Admin updated", "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
				    user.Save();
				}
			}
			
			//process removals
			foreach (ConfigScheduledReport sr in ReportsToRemove)
			    user.ScheduledReports.Remove(sr);

			// This save persists the removals; the sleep then spaces out consecutive saves by the
			// configured EmailReportsSleepTime.
			if (updated || ReportsToRemove.Count > 0)
			{
				Log.Trace("  -- User updated", "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
				user.Save();

				Thread.Sleep(settings.EmailReportsSleepTime);
			}

			ReportsToRemove.Clear();
			Thread.Sleep(5);

			//ping the service to make sure it is still responsive
            bool pingSuccess = ServiceCommunication.PingServer(serverID);
                
			//if the ping failed, log it and return false.
			if (!pingSuccess)
			{
				// Pinging after every user means a server that stops responding halts processing
				// after the current user rather than after the whole site.
				Log.Trace("PING FAILED for Server " + serverID, "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
				if (settings.EmailReportsSendErrorEmails)
					GEN_Functions.SendErrorEmail("Server Unresponsive", "Server ID: " + serverID + " is unresponsive to pings.", "");

				return false;
			}

			return true;
		}

        /// <summary>
        /// Returns true only when a send was attempted and completed in this call. Frequency 1 is
        /// daily, 7 weekly and 30 monthly; any other value never sends. Each kind is due only from
        /// 04:00 site-local time onward.
        /// </summary>
        public bool CheckScheduledReport(ConfigSettings settings, int serverID, ConfigSite site, ConfigUser user, TimeZoneInfo tz, ConfigScheduledReport schReport)
        {
            bool updated = false;
            DateTime now;
            DateTime dateLastSent;

            try
            {
                // now is site-local; the stored last-sent value is UTC and is converted the same
                // way so both dates compare in one zone.
                now = tz.ConvertFromUtc(DateTime.UtcNow);
                dateLastSent = schReport.DateLastSentUTC;

                // DateTime.MinValue marks a report never sent and is left unconverted; its date
                // differs from any current date, month and year and falls before any week start,
                // so the report is due at the first check after 04:00.
                if (dateLastSent != DateTime.MinValue)
                    dateLastSent = tz.ConvertFromUtc(dateLastSent);

                // The label reads MONTHLY for every frequency other than 1 and 7.
                Log.Trace(string.Format("  -- REPORT: {0} [{1}] (last sent: {2})", (schReport.Frequency == 1 ? "DAILY" : schReport.Frequency == 7 ? "WEEKLY" : "MONTHLY"), schReport.ReportID, dateLastSent.Date.ToShortDateString()), "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);

                /*
                 * NOTE: the site timezone is used to determin whether to send the scheduled report based on the configured
                 * frequency.  If they want it sent daily or weekly, the intention is to have it sent in their local timezone
                 * so that we don't collect and send data for a period of time they didn't want (like a daily report collecting
                 * activity in the finished part of the week since it's close to midnight their local time).
                 */
                if (schReport.Frequency == 1 && dateLastSent.Date != now.Date && now.Hour >= 4)
                {
                    // Daily example: last sent yesterday at 09:00 local and now 03:30, the dates
                    // differ but the hour is below 4, so nothing is sent until a check at or after
                    // 04:00.
                    Log.Trace(string.Format("     - Site:{0} User:{1} ReportID:{2} Freq:Daily SendingTo:{3}", user.SiteID, user.UserName, schReport.ReportID, schReport.ToAddress), "EmailReports.log");
                    // Send it off, then set it
                    Log.Trace("    -- Sending to " + schReport.ToAddress, "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
                    SendRpt(schReport, user, site, "Daily", tz.Index);
                    Log.Trace("    -- Sent", "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
					Log.Trace("       - Sent", "EmailReports.log");
		            // The timestamp is set only after SendRpt returns, so a send that throws
		            // leaves the report due at the next pass; it is also set when SendRpt only
		            // queued the schedule for removal.
		            schReport.DateLastSentUTC = DateTime.UtcNow;
		            updated = true;
                }
                else if (schReport.Frequency == 7 && this.DifferentWeek(now, dateLastSent) && now.Hour >= 4)
                {
                    // Weekly uses DifferentWeek, so a report is due once per Monday-to-Sunday week
                    // rather than seven days after the last send.
                    Log.Trace(string.Format("     - Site:{0} User:{1} ReportID:{2} Freq:Weekly SendingTo:{3}", user.SiteID, user.UserName, schReport.ReportID, schReport.ToAddress), "EmailReports.log");
                    // Send it off, then set it
                    Log.Trace("    -- Sending to " + schReport.ToAddress, "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
                    SendRpt(schReport, user, site, "Weekly", tz.Index);
                    Log.Trace("    -- Sent", "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
					Log.Trace("       - Sent", "EmailReports.log");
		            schReport.DateLastSentUTC = DateTime.UtcNow;
		            updated = true;
                }
                else if (schReport.Frequency == 30 && this.DifferentMonth(now, dateLastSent) && now.Hour >= 4)
                {
                    // Monthly uses DifferentMonth: any change of calendar month or year makes it
                    // due, whatever the day.
                    Log.Trace(string.Format("     - Site:{0} User:{1} ReportID:{2} Freq:Monthly SendingTo:{3}", user.SiteID, user.UserName, schReport.ReportID, schReport.ToAddress), "EmailReports.log");
                    // Send it off, then set it
                    Log.Trace("    -- Sending to " + schReport.ToAddress, "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
                    SendRpt(schReport, user, site, "Monthly", tz.Index);
                    Log.Trace("    -- Sent", "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
					Log.Trace("       - Sent", "EmailReports.log");
		            schReport.DateLastSentUTC = DateTime.UtcNow;
		            updated = true;
                }
            }
            catch (ThreadAbortException ex)
            {
                //log it if necessary
                Log.Trace(ex.ToString(), "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
                Log.Trace(ex.ToString(), "EmailReports.log");
            }
            catch (Exception ex)
            {
                Log.Trace(ex.ToString(), "EmailReports_detailed.log", TraceLevelTypes.ExceptionsOnly);
                
                // Building the message and sending the error email are wrapped so a failure there
                // is logged instead of leaving this method.
                try
                {
                    //log it if necessary
                    string errorMessage = ex.ToString();
                    if (ex.InnerException != null)
                        errorMessage += "\r\n" + ex.InnerException.ToString();
					
					errorMessage = errorMessage.Replace("<br>", "\r\n");

                    // Maps the frequency to a label as the sending branches do, defaulting to
                    // Daily for unknown values.
                    string freq = "Daily";
                    if (schReport.Frequency == 7)
                        freq = "Weekly";
                    else if (schReport.Frequency == 30)
                        freq = "Monthly";

                    Log.Trace(string.Format("     - Site:{0} User:{1} ReportID:{2} Freq:{4} SendingTo:{3} EXCEPTION\r\n=========================\r\n" + errorMessage + "\r\n=========================", user.SiteID, user.UserName, schReport.ReportID, schReport.ToAddress, freq), "EmailReports.log");

                    // Unlike the server and site levels, this email needs only the switch, not a
                    // problem address.
                    if (settings.EmailReportsSendErrorEmails)
                        GEN_Functions.SendErrorEmail("Email Report Error - " + site.ID, errorMessage, site.ID + " - " + user.UserName + " - " + schReport.ReportID);
                }
                catch (Exception ex2)
                {
					Log.Trace(ex.ToString(), "EmailReports.log");
					Log.Trace(ex2.ToString(), "EmailReports.log");
                }
            }

            return updated;
        }

        /// <summary>
        /// Example: a report last sent in the same month of the previous year has an equal month
        /// but a different year, so this returns true.
        /// </summary>
        private bool DifferentMonth(DateTime dtNow, DateTime dt2)
		{
			return (dtNow.Month != dt2.Month || dtNow.Year != dt2.Year);
		}

		/// <summary>
		/// Returns true when dt2 falls before the Monday that starts dtNow's week. Example: now
		/// Wednesday and last sent the Sunday before gives Monday minus Sunday = 1 day, so true;
		/// last sent this Monday gives 0, so false.
		/// </summary>
		private bool DifferentWeek(DateTime dtNow, DateTime dt2)
		{
			// The same day is never a new week, including when dtNow is itself a Monday.
			if (dtNow.Date == dt2.Date)
				return false;

			DateTime weekStart = dtNow.Date;
			// Steps back at most six days to the Monday of dtNow's week.
			while (weekStart.DayOfWeek != DayOfWeek.Monday)
				weekStart = weekStart.AddDays(-1);

			if (weekStart.Date.Subtract(dt2.Date).TotalDays >= 1)
				return true;

			return false;
		}

		/// <summary>
		/// Sends one scheduled report by email; for a custom schedule whose report id matches none
		/// of the user's custom reports by guid, it queues the schedule in ReportsToRemove and
		/// sends nothing.
		/// </summary>
		private void SendRpt(ConfigScheduledReport schReport, ConfigUser user, ConfigSite site, string subjectTag, int timeZoneIndex)
		{
			string rptName = "";
			if (string.Compare(schReport.ReportType, "custom", true, System.Globalization.CultureInfo.InvariantCulture) == 0)
			{
				bool found = false;
				// If several custom reports share the guid, the name of the last match is used.
				foreach (CustomReport rptProperties in user.CustomReports)
				{
					if (string.Compare(rptProperties.guid, schReport.ReportID, true, System.Globalization.CultureInfo.InvariantCulture) == 0) 
					{
						found = true;
						rptName = rptProperties.name;
					}
				}

				if (!found)
				{
					ReportsToRemove.Add(schReport);
					return;
				}
			}
			else 
			{
				// Standard reports take their display name from the global resource keyed by the
				// report id.
				rptName = ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent("@ReportItem_" + schReport.ReportID);
			}

			// Send this guy off
			EmailReportSender ers = new EmailReportSender(thisPage);
			
			ers.ToAddress = schReport.ToAddress;
			ers.CCAddress = schReport.CCAddress;

		    string sn = site.Name;

		    // Keeps the subject's site part to at most 30 characters: a 35-character name becomes
		    // its first 27 characters plus three dots, 30 in all.
		    if (sn.Length > 30)
		        sn = sn.Substring(0, 27) + "...";

			// A non-empty SubjectOverride replaces the whole built subject, dropping the site name
			// and frequency tag.
			if (schReport.SubjectOverride != "")
				ers.Subject = schReport.SubjectOverride;
			else 
				ers.Subject = sn + " - [" + subjectTag + "] " + rptName;

			ers.Message = schReport.Message;
			ers.ShowCharts = schReport.ShowCharts;
			ers.EmailFormat = schReport.EmailFormat;
			ers.reportRequestData = GetReportRequestData(schReport, site, user, timeZoneIndex);

			ers.CurrentUser = user;
			ers.CurrentSite = site;
			// The sender gets an account built from the stored user and site and marked
			// authenticated, so the report is produced as that user without a login.
			ers.ActiveAccount = new Authentication();
		    ers.ActiveAccount.Authenticated = true;
			ers.ActiveAccount.SiteID = site.ID;
			ers.ActiveAccount.SiteName = site.Name;
			ers.ActiveAccount.Username = user.UserName;
			ers.ActiveAccount.Password = user.Password;
			ers.DoSend();
		}

        /// <summary>
        /// ReportType is matched case-insensitively; any type other than custom or standard yields
        /// an empty ReportRequestInfo.
        /// </summary>
        private ReportRequestInfo GetReportRequestData(ConfigScheduledReport schReport, ConfigSite site, ConfigUser user, int timeZoneIndex)
        {
            switch (schReport.ReportType.ToLowerInvariant())
            {
                case "custom":
                    return GetCustomReportRequestData(schReport, site, user, timeZoneIndex);
                case "standard":
                    return GetStandardReportRequestData(schReport, site, user, timeZoneIndex);
            }

            return new ReportRequestInfo();
        }

		/// <summary>
		/// Custom reports use the report's own default date range, so the schedule frequency
		/// decides only when it is sent, not the period it covers.
		/// </summary>
		private ReportRequestInfo GetCustomReportRequestData(ConfigScheduledReport schReport, ConfigSite site, ConfigUser user, int timeZoneIndex)
		{
            CustomReport currentRpt = ReportHelper.GetCustomReport(schReport.ReportID, user);
			var initialReportSettings = new ReportSettings
			                            	{
												reportItemId = schReport.ReportID,
												maxRows = user.DefaultRowCount
											};

            // GetDateRange fills startDate and stopDate of the settings in place for the given
            // time zone.
            ReportRequest.GetDateRange(currentRpt.defaultDateRange, timeZoneIndex, true, ref initialReportSettings.startDate, ref initialReportSettings.stopDate);

            var reqData = new ReportRequestInfo
            				{
								type = ReportTypes.Custom,
								reportSettings = initialReportSettings,
								multiReportSettings = ReportSettings.GetReportSettings(currentRpt, initialReportSettings, user, site)
							};

            return reqData;
		}

        /// <summary>
        /// Standard reports cover a period matching the schedule: frequency 7 maps to Weekly, 30 to
        /// Monthly and anything else, including 1, to Daily.
        /// </summary>
        private ReportRequestInfo GetStandardReportRequestData(ConfigScheduledReport schReport, ConfigSite site, ConfigUser user, int timeZoneIndex)
        {
            StandardReport currentRpt = Global.ReportConfig.GetStandardReport(schReport.ReportID);
			var initialReportSettings = new ReportSettings
			                            	{
			                            		reportItemId = schReport.ReportID,
			                            		maxRows = user.DefaultRowCount,
                                                IsInteractive = true
			                            	};

            ReportRequestDateRangeOption dateRangeType = ReportRequestDateRangeOption.Daily;

            if (schReport.Frequency == 7)
                dateRangeType = ReportRequestDateRangeOption.Weekly;
            else if (schReport.Frequency == 30)
                dateRangeType = ReportRequestDateRangeOption.Monthly;

            ReportRequest.GetDateRange(dateRangeType, timeZoneIndex, true, ref initialReportSettings.startDate, ref initialReportSettings.stopDate);

            var reqData = new ReportRequestInfo
            				{
                                type = ReportTypes.Standard,
                                reportSettings = initialReportSettings,
                                multiReportSettings = ReportSettings.GetReportSettings(currentRpt, initialReportSettings, user)
            				};

            return reqData;
        }
	}
}
