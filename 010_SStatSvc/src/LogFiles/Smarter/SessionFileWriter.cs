using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using EvbeDex.Common;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.Config;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.Utility;

namespace SStatSvc.LogFiles.Smarter
{
    /// <summary>
    /// Groups one day's hits into sessions (same client address, user agent and host, no gap
    /// longer than the session timeout) and stores them with the day when closed. A session ends
    /// when a later hit of its visitor comes after the timeout, when the log has gone past its
    /// timeout, or when the day is closed after its timeout has passed; each ended session is
    /// reported once through SessionCompleted. Sessions still open at midnight go on in the next
    /// day's file under the same id.
    /// </summary>
    public class SessionFileWriter
    {
        public delegate void SessionCompletedHandler(object sender, SessionCompletedEventArgs e, LookupSupport lookupSupporter);
        public event SessionCompletedHandler SessionCompleted;

        private SiteSettings details;
        private LookupSupport lookupSupporter;
        private DateTime day = DateTime.MinValue;
        private DateTime lastSweep = DateTime.MinValue;
        private long nextSessionID;
        private Dictionary<long, SessionItemRecord> sessions = new Dictionary<long, SessionItemRecord>();
        private Dictionary<string, SessionItemRecord> activeSessions = new Dictionary<string, SessionItemRecord>();

        public SessionFileWriter(SiteSettings detailsIn, LookupSupport lookupSupporterIn)
        {
            details = detailsIn;
            lookupSupporter = lookupSupporterIn;
        }

        private int Timeout
        {
            get { return ServerSettings.Settings.DefaultSessionTimeout; }
        }

        /// <summary>
        /// Takes up the day's stored sessions, and the sessions the day before left open.
        /// </summary>
        public void Open(DateTime dayIn)
        {
            day = dayIn.Date;
            sessions.Clear();
            activeSessions.Clear();
            lastSweep = DateTime.MinValue;
            // Ids are unique per site: the day number in the high half, a count in the low half.
            nextSessionID = ((day.Ticks / TimeSpan.TicksPerDay) << 32) + 1;

            SessionFileReader reader = new SessionFileReader();
            reader.Load(day.AddDays(-1), details);
            foreach (SessionItemRecord session in reader.AllSessionValues)
            {
                if (session.isActive)
                    sessions[session.SessionID] = session;
            }
            reader.Load(day, details);
            foreach (SessionItemRecord session in reader.AllSessionValues)
            {
                sessions[session.SessionID] = session;
                if (session.SessionID >= nextSessionID)
                    nextSessionID = session.SessionID + 1;
            }
            foreach (SessionItemRecord session in sessions.Values)
            {
                if (session.isActive)
                    activeSessions[session.SessionIdString] = session;
            }
        }

        /// <summary>
        /// Adds the hit to its visitor's session, starting a new one when there is none open,
        /// and gives the hit the session's id.
        /// </summary>
        public void Process(Hit theHit, string uriStem)
        {
            SessionItemRecord session;
            if (activeSessions.TryGetValue(theHit.SessionIDString, out session) && !session.IsInSession(theHit, Timeout))
            {
                CompleteSession(session);
                session = null;
            }
            if (session == null)
            {
                session = new SessionItemRecord();
                session.SessionID = nextSessionID++;
                session.ClientIPID = theHit.ClientIPID;
                session.UserAgentID = theHit.UserAgentID;
                session.HostID = theHit.HostID;
                session.ServerDNSID = theHit.ServerDNSID;
                session.ClientDNSID = theHit.ClientDNSID;
                session.SiteNameID = theHit.SiteNameID;
                session.ComputerNameID = theHit.ComputerNameID;
                if (theHit.ServerIP.Length > 0)
                    session.ServerIPVal = ConvertHelper.IPToLong(Lookup_ClientIP.GetIPAddress(theHit.ServerIP));
                session.ServerPort = (short)theHit.ServerPort;
                session.FirstCookie = theHit.Cookie ?? "";
                sessions[session.SessionID] = session;
                activeSessions[theHit.SessionIDString] = session;
            }
            theHit.SessionID = session.SessionID;
            session.AddToSession(theHit, uriStem, lookupSupporter, details);

            // Once a minute of log time, the sessions the log has left behind are ended.
            if (theHit.LogTime > lastSweep.AddMinutes(1))
            {
                lastSweep = theHit.LogTime;
                CompleteSessionsBefore(theHit.LogTime);
            }
        }

        public SessionItemRecord GetActiveSession(string sessionIDString)
        {
            SessionItemRecord session;
            activeSessions.TryGetValue(sessionIDString, out session);
            return session;
        }

        /// <summary>
        /// Ends the sessions whose timeout has passed by the end of the day (and by now), and
        /// stores the day's sessions.
        /// </summary>
        public void Close()
        {
            if (day == DateTime.MinValue)
                return;
            DateTime end = day.AddDays(1);
            if (DateTime.UtcNow < end)
                end = DateTime.UtcNow;
            CompleteSessionsBefore(end);
            Save();
            sessions.Clear();
            activeSessions.Clear();
            day = DateTime.MinValue;
        }

        private void CompleteSessionsBefore(DateTime time)
        {
            List<SessionItemRecord> ended = new List<SessionItemRecord>();
            foreach (SessionItemRecord session in activeSessions.Values)
            {
                if (session.SessionEnd.AddMinutes(Timeout) <= time)
                    ended.Add(session);
            }
            foreach (SessionItemRecord session in ended)
                CompleteSession(session);
        }

        private void CompleteSession(SessionItemRecord session)
        {
            session.isActive = false;
            activeSessions.Remove(session.SessionIdString);
            if (SessionCompleted != null)
                SessionCompleted(this, new SessionCompletedEventArgs(session), lookupSupporter);
        }

        private void Save()
        {
            string fileName = SessionFileReader.GetFileName(day, details);
            if (sessions.Count == 0)
                return;
            string tempFile = details.GetTempFile();
            ZipOutputStream zipOut = new ZipOutputStream(FileHelper.SafeOpenFile(tempFile, FileMode.Create, FileAccess.Write));
            zipOut.SetLevel(ServerSettings.Settings.CompressionLevel);
            zipOut.PutNextEntry(new ZipEntry("File"));
            BinaryWriter writer = new BinaryWriter(zipOut, Encoding.UTF8);
            StandardHeader header = new StandardHeader(SessionFileReader.HeaderText, 100);
            Stats.StatsItemQuery.GetDailyHeaderDates(ref header.DateStart, ref header.DateEnd, day);
            header.Write(writer);
            foreach (SessionItemRecord session in sessions.Values)
                session.Save(writer);
            writer.Flush();
            zipOut.CloseEntry();
            zipOut.Finish();
            zipOut.Close();
            FileHelper.CopyFileWithBackup(tempFile, fileName, FileHelper.CopyFileValidation.Zip, false);
        }
    }
}
