/*
 * Shared helpers for error e-mail, per-site data date ranges and the row-count setting.
 * SendErrorEmail sends HTML mail to the configured problem address through the configured SMTP
 * server. It sends a given subject and body at most once an hour. GetStatsDates asks the site's
 * server for its available date range, and GetStatsDatesCached keeps that answer in the ASP.NET
 * cache for 30 seconds. GetMaxRowOption picks the largest number from the comma-separated row
 * options.
 */
using System;
using System.Collections.Generic;
using System.Net.Mail;
using System.Text;
using System.Web;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common.ExtensionMethods;
using SSWeb.HelperClasses.Threads;

namespace SSWeb.HelperClasses.Utility;
public static class MiscFunctions
{
    private static readonly object FloodDetectionLocker = new object();

    /// <summary>
    /// Maps each message key to the time until which that message is suppressed. Entries are
    /// overwritten but never removed.
    /// </summary>
    private static readonly Dictionary<string, DateTime?> FloodDetectionDictionary = new Dictionary<string, DateTime?>(StringComparer.OrdinalIgnoreCase);

    private static bool DoesEmailFloodDetectionPass(string subject, string body)
    {
        // The key is the subject followed by the body's hash code, so a null body counts as an
        // empty one and different bodies with equal hashes share one window.
        string key = subject + (body ?? "").GetHashCode();
        using (FloodDetectionLocker.FullLock())
        {
            DateTime? valueOrDefault = FloodDetectionDictionary.GetValueOrDefault(key);
            // For example, after a send at 10:00, repeats up to 11:00 are dropped, and the first
            // repeat after 11:00 passes and starts a new window. The window is recorded before
            // sending, so a send that fails still suppresses repeats.
            if (valueOrDefault.HasValue && valueOrDefault.Value >= DateTime.UtcNow)
            {
                return false;
            }
            FloodDetectionDictionary[key] = DateTime.UtcNow.AddMinutes(60.0);
        }
        return true;
    }

    public static void SendErrorEmail(string subject, string message)
    {
        try
        {
            ConfigSettings settings = AppConfigFile.Settings;
            // The flood check runs last, so a message skipped for a blank address or disabled
            // error mail does not open a suppression window.
            if (settings.ProblemEmailAddress == "" || !settings.EmailReportsSendErrorEmails || !DoesEmailFloodDetectionPass(subject, message))
            {
                return;
            }
            MailMessage mailMessage = new MailMessage(settings.FromEmailAddress, settings.ProblemEmailAddress)
            {
                Subject = subject,
                Body = message,
                IsBodyHtml = true,
                BodyEncoding = Encoding.UTF8,
                SubjectEncoding = Encoding.UTF8,
                HeadersEncoding = Encoding.UTF8
            };
            using SmtpClient smtpClient = new SmtpClient();
            // DefaultSMTPServer is "host" or "host:port", e.g. "mail:2525" sets port 2525. With no
            // colon, or with more than one, only the host is set. A non-numeric port throws into
            // the catch, and no mail is sent.
            string[] hostAndPort = settings.DefaultSMTPServer.Split(':');
            smtpClient.Host = hostAndPort[0];
            if (hostAndPort.Length == 2)
            {
                smtpClient.Port = int.Parse(hostAndPort[1]);
            }
            smtpClient.Timeout = 30000;
            smtpClient.EnableSsl = settings.EnableSmtpSsl;
            smtpClient.DeliveryMethod = SmtpDeliveryMethod.Network;
            // Explicit credentials are used only when auth is enabled and both the username and
            // the password are non-empty; otherwise the client's default credential setting is
            // kept.
            if (settings.EnableSmtpAuth && settings.SmtpAuthUsername.Length > 0 && settings.SmtpAuthPassword.Length > 0)
            {
                smtpClient.UseDefaultCredentials = false;
                smtpClient.Credentials = new System.Net.NetworkCredential(settings.SmtpAuthUsername, settings.SmtpAuthPassword);
            }
            smtpClient.Send(mailMessage);
        }
        catch
        {
        }
    }

    /// <summary>
    /// Always returns an object with SiteID and the refresh time set. The two dates stay null when
    /// the server is inactive, when it returns no range, or when any step throws, and failures are
    /// logged.
    /// </summary>
    public static SiteDateInformation GetStatsDates(int siteId)
    {
        SiteDateInformation siteDateInformation = new SiteDateInformation
        {
            SiteID = siteId,
            DateLastRefreshedUtc = DateTime.UtcNow
        };
        try
        {
            ConfigSite configSite = ConfigSite.GetOne(siteId);
            if (!ServiceCheck.IsServerActive(ConfigSite.GetOne(siteId).GetServer().ID))
            {
                return siteDateInformation;
            }
            RalveLia.Config.Remoting.Interfaces.IServiceOperations serverOperationsObject = QueryHelperFunctions.GetServerOperationsObject(configSite.GetServer().IP);
            SiteDateRangeInfo siteDateRangeInfo;
            using (new EvbeDex.Common.IO.Logging.RemotingTracker())
            {
                siteDateRangeInfo = serverOperationsObject.GetDateRangeForSite(siteId);
            }
            if (siteDateRangeInfo != null)
            {
                siteDateInformation.DateEarliestAvailable = siteDateRangeInfo.StartDate;
                siteDateInformation.DateLatestAvailable = siteDateRangeInfo.EndDate;
            }
        }
        catch (Exception ex)
        {
            RalveLia.Config.Utility.Logging.Log.SSWeb.AddException(ex, EvbeDex.Common.Logging.LogLevels.Error);
        }
        return siteDateInformation;
    }

    public static SiteDateInformation GetStatsDatesCached(int siteId)
    {
        // Outside a request there is no cache to use, so an empty result is returned without
        // calling the server.
        if (HttpContext.Current == null)
        {
            return new SiteDateInformation
            {
                SiteID = siteId,
                DateLastRefreshedUtc = DateTime.UtcNow
            };
        }
        string key = $"GeneralFunctions.GetStatsDatesCached.{siteId}";
        SiteDateInformation siteDateInformation = HttpContext.Current.Cache[key] as SiteDateInformation;
        // A cached entry is reused only when both dates are present, so a site without a known
        // range is fetched again on every call.
        if (siteDateInformation != null && siteDateInformation.DateEarliestAvailable.HasValue && siteDateInformation.DateLatestAvailable.HasValue)
        {
            return siteDateInformation;
        }
        siteDateInformation = GetStatsDates(siteId);
        // Absolute 30-second expiry. The result is stored even when its dates are null.
        HttpContext.Current.Cache.Insert(key, siteDateInformation, null, DateTime.UtcNow.AddSeconds(30.0), System.Web.Caching.Cache.NoSlidingExpiration);
        return siteDateInformation;
    }

    public static int GetMaxRowOption()
    {
        // For example, "25,100,50" gives 100. An empty setting or a non-numeric entry makes
        // int.Parse throw to the caller.
        string[] rowOptions = AppConfigFile.Settings.RowOptionsList.Split(',');
        int result = 0;
        bool isFirst = true;
        foreach (string rowOption in rowOptions)
        {
            if (isFirst)
            {
                result = int.Parse(rowOption);
                isFirst = false;
            }
            else if (int.Parse(rowOption) > result)
            {
                result = int.Parse(rowOption);
            }
        }
        return result;
    }
}
