using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.Config;
using SStatSvc.Utility;

namespace SStatSvc.LogFiles.Smarter
{
    /// <summary>
    /// Reads the sessions stored for one day (sessions-dd.dat in the month folder): a zip entry
    /// "File" holding a header and then the session records. A session that runs past midnight is
    /// stored with each day it has hits on, so the later day holds its fuller record.
    /// </summary>
    public class SessionFileReader
    {
        public const string FileNameId = "sessions";
        public const string HeaderText = "RalveLia.Sessions";

        private Dictionary<long, SessionItemRecord> sessions = new Dictionary<long, SessionItemRecord>();

        public static string GetFileName(DateTime day, SiteSettings details)
        {
            return FileHelper.GetSaveFileByDay(FileNameId, details.FullSmarterLogPath, day, false);
        }

        /// <summary>
        /// Loads the day's sessions in place of those held; a day without a file has none.
        /// </summary>
        public void Load(DateTime day, SiteSettings details)
        {
            Clear();
            string fileName = GetFileName(day, details);
            if (!File.Exists(fileName))
                return;
            ZipFile zFile = new ZipFile(FileHelper.SafeOpenFile(fileName, FileMode.Open, FileAccess.Read));
            try
            {
                ZipEntry entry = zFile.GetEntry("File");
                if (entry == null)
                    return;
                using (BinaryReader reader = new BinaryReader(zFile.GetInputStream(entry), Encoding.UTF8))
                {
                    StandardHeader header = new StandardHeader(HeaderText, 100);
                    header.Read(reader);
                    if (header.DataOffset - header.Length > 0)
                        reader.ReadBytes(header.DataOffset - header.Length);
                    while (true)
                    {
                        SessionItemRecord session = new SessionItemRecord();
                        try
                        {
                            session.Load(reader);
                        }
                        catch (EndOfStreamException)
                        {
                            break;
                        }
                        sessions[session.SessionID] = session;
                    }
                }
            }
            finally
            {
                zFile.Close();
            }
        }

        public SessionItemRecord GetSession(long sessionID)
        {
            SessionItemRecord session;
            sessions.TryGetValue(sessionID, out session);
            return session;
        }

        public ICollection<SessionItemRecord> AllSessionValues
        {
            get { return sessions.Values; }
        }

        /// <summary>
        /// The sessions in the order they began.
        /// </summary>
        public SessionItemRecord[] AllSessionValuesSorted
        {
            get
            {
                SessionItemRecord[] items = new SessionItemRecord[sessions.Count];
                sessions.Values.CopyTo(items, 0);
                Array.Sort(items);
                return items;
            }
        }

        public void Clear()
        {
            sessions.Clear();
        }
    }
}
