/*
 * Stores one day of request hits in a zip archive whose single entry is named "File", and rebuilds
 * log entries from those hits by joining session records and lookup tables. Open must be called
 * before any read or write. Opening for read attaches a reader to the existing archive. Opening
 * for write starts a temporary archive, copies any existing hits for that day into it, and wires
 * the session writer's completion event to two stats collectors. Close ends whatever mode is open:
 * it flushes the session writer and the collectors, finishes the temporary archive and copies it
 * over the day's file. Close also runs at the start of every Open, so switching days saves the
 * previous day first.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Net;
using System.Data;
using System.Diagnostics;

using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.Utility;

using EvbeDex.Web;
using ICSharpCode.SharpZipLib.Zip;

namespace SStatSvc.LogFiles.Smarter
{
    /// <summary>
    /// Smarter log file class.
    /// This class is inherited from the LogFile class.
    /// It provides Open/Write/Read/Close methods for Smarter data.
    /// </summary>
    public class SmarterLogFile : LogFile
    {
        /// <summary>
        /// Day given to the last Open; ReadAll uses it to look up sessions in the following day and
        /// then reload this one.
        /// </summary>
        private DateTime thisDay;
        /// <summary>
        /// Set by Write to each written entry's LogTime, and stays MinValue until something is
        /// written.
        /// </summary>
        public DateTime LastEntryUTCDate = DateTime.MinValue;
        
        /// <summary>
        /// Exists only between a write-mode Open and Close; Write depends on it.
        /// </summary>
        private SessionFileWriter SessionManagerWriter;
        /// <summary>
        /// Created by a read-mode Open; every read method looks up the hit's session through it.
        /// </summary>
        public SessionFileReader SessionManagerReader;

        #region Stat Collection Additions
        /// <summary>
        /// Recreated by each Open and fed non-spider hits plus completed sessions; Close flushes
        /// it, disposes it and sets it to null.
        /// </summary>
        private Stats.StatsDataCollector statsCollector;
        /// <summary>
        /// Spider counterpart of statsCollector, handled the same way.
        /// </summary>
        private Stats.StatsDataCollector_Spider statsCollector_Spider;
        #endregion

        /// <summary>
        /// Close treats a non-null value as meaning read mode is open, which is why the write-mode
        /// merge sets it back to null.
        /// </summary>
        private BinaryReader brRequests;
        /// <summary>
        /// A non-null value tells Close that a write-mode archive needs finishing and copying into
        /// place.
        /// </summary>
        private BinaryWriter bwRequests;
        /// <summary>
        /// Turns stored IDs back into strings; Open and Close keep its Day in step with the open
        /// day.
        /// </summary>
        public SStatSvc.LogFiles.Smarter.Lookups.LookupSupport lookupSupporter;

        /// <summary>
        /// zipStream, zFile and entry hold the input side of an existing archive, either in read
        /// mode or during the merge.
        /// </summary>
        public Stream zipStream;
        public ZipFile zFile;
        public ZipEntry entry;

        /// <summary>
        /// Output archive written to tempZipFileName; the day's file itself is only replaced in
        /// Close.
        /// </summary>
        public ZipOutputStream zipStreamOut;
        public string tempZipFileName = string.Empty;

        /// <summary>
        /// Computed by Open from the day and ThisPath, and used by Close as the copy destination.
        /// </summary>
        public string thisFileName = string.Empty;

        #region Constructor(s)

        /// <summary>
        /// Constructor.
        /// </summary>
        public SmarterLogFile(SiteSettings detailsIn, 
            Lookups.LookupSupport lookupSupporterIn,
            string pathIn) : base(detailsIn, pathIn)
        {
            // The lookup supporter is owned by this object, and Dispose disposes it.
            lookupSupporter = lookupSupporterIn;
        }

        #endregion

        #region Dispose Method
        /// <summary>
        /// Dispose closes the streams and collectors, but unlike Close it does not flush the
        /// collectors or copy the temporary archive into place, so written data is kept only if
        /// Close ran first. base.Dispose sits in finally so it runs even if one of these closes
        /// throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing)
                {
                    lookupSupporter.Dispose();
                    if (bwRequests != null)
                        bwRequests.Close();
                    if (brRequests != null)
                        brRequests.Close();
                    if (zipStreamOut != null)
                        zipStreamOut.Close();

                    #region Stat Collection Disposal
                    if (statsCollector != null)
                        statsCollector.Dispose();
                    if (statsCollector_Spider != null)
                        statsCollector_Spider.Dispose();
                    #endregion
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
        #endregion

        #region Open/Close/Read/Write methods

        /// <summary>
        /// This function opens the files for read/write access.  This function
        /// must be called before any reading/writing occurs.
        /// </summary>
        /// <param name="day">DateTime: day to open</param>
        /// <param name="access">FileAccess: Write or Read mode</param>
        public void Open(DateTime day, FileAccess access)
        {
            // Allocated only when an existing file has to be merged.
            byte[] buffer = null;

            // Saves and releases any day that is already open before tracking variables are
            // overwritten.
            Close();

            // Set some tracking variables
            thisDay = day;
            lookupSupporter.Day = day;
            // Counters are per opened day.
            this.LineOffset = 0;
            this.GoodRecordCount = 0;
            this.BadRecordCount = 0;

            // Make sure the stat collector has been initialized with nulls to start
            statsCollector = new Stats.StatsDataCollector(details);
            // Close has nulled the previous collectors, so each Open starts new ones for both
            // modes.
            statsCollector_Spider = new Stats.StatsDataCollector_Spider(details);

            // The path of the day's "requests" file, used to read from in read mode and as the
            // final destination in write mode.
            thisFileName = SStatSvc.Utility.FileHelper.GetSaveFileByDay("requests", this.ThisPath, day, false);

            // Read mode needs the file to exist, and a missing file raises FileNotFoundException.
            if (access == FileAccess.Read)
            {
                // Check to see if the file is there
                if (!System.IO.File.Exists(thisFileName))
                    throw new System.IO.FileNotFoundException("File not found", thisFileName);

                // Open our existing strats
                zFile = new ZipFile(FileHelper.SafeOpenFile(thisFileName, FileMode.Open, FileAccess.Read));
                // Same entry name that write mode puts into the archive.
                entry = zFile.GetEntry("File");
                zipStream = zFile.GetInputStream(entry);

                // ASCII matches the encoding the writer side uses for the same entry.
                brRequests = new BinaryReader(zipStream, System.Text.Encoding.ASCII);

                // Sessions for the day are loaded up front so each hit can be joined to its
                // session by ID.
                SessionManagerReader = new SessionFileReader();
                SessionManagerReader.Load(day, details);
            }
            else
            {
                // Write mode: hits go to a temporary archive while the session writer tracks
                // sessions.
                SessionManagerWriter = new SessionFileWriter(details, lookupSupporter);

                #region Stat Collection SessionCompleted Subscription
                // Subscriptions are made before the writer opens, so every session it completes
                // reaches both collectors.
                SessionManagerWriter.SessionCompleted += new SessionFileWriter.SessionCompletedHandler(statsCollector.OnSessionCompleted);
                SessionManagerWriter.SessionCompleted += new SessionFileWriter.SessionCompletedHandler(statsCollector_Spider.OnSessionCompleted);
                #endregion

                SessionManagerWriter.Open(day);
                // Writing to a temporary file leaves the existing day's file untouched until Close
                // copies the finished archive over it.
                tempZipFileName = this.details.GetTempFile();
                
                zipStreamOut = new ZipOutputStream(FileHelper.SafeOpenFile(tempZipFileName, FileMode.Create, FileAccess.Write));
                zipStreamOut.SetLevel(ServerSettings.Settings.CompressionLevel);
                zipStreamOut.PutNextEntry(new ZipEntry("File"));
                bwRequests = new BinaryWriter(zipStreamOut, System.Text.Encoding.ASCII);

                #region Merge Old File Data
                // Check if the file exists.  If it does we will read the data into the new file.
                if (System.IO.File.Exists(thisFileName))
                {
                    // Read the zipfile, copy Hit data to new file
                    zFile = new ZipFile(FileHelper.SafeOpenFile(thisFileName, FileMode.Open, FileAccess.Read));
                    // If the old archive has no "File" entry, nothing is merged and Close later
                    // replaces the file with new hits only.
                    entry = zFile.GetEntry("File");
                    if (entry != null)
                    {
                        // The reader is created only so the cleanup below can close it together
                        // with the stream.
                        zipStream = zFile.GetInputStream(entry);
                        brRequests = new BinaryReader(zipStream, System.Text.Encoding.ASCII);

                        // Copy the data until we finish (read == 0)
                        // We use a buffer instead of a raw copy b/c we don't control when the entry is complete and can't copy beyond that point
                        if (buffer == null)
                            buffer = new byte[2 << 13]; // 16K

                        // Copies the decompressed bytes of the old entry into the new entry in
                        // chunks of 2 << 13 = 16384 bytes; Read returns 0 at the end of the entry,
                        // which ends the loop.
                        int read;
                        do
                        {
                            read = zipStream.Read(buffer, 0, buffer.Length);
                            if (read > 0)
                                zipStreamOut.Write(buffer, 0, read);
                        } while (read > 0);

                        // The copy operation completed, get rid of the streams
                        if (zipStream != null)
                            zipStream.Close();
                        brRequests.Close();
                        zipStream = null;
                        // Must be set to null so that Close does not mistake write mode for read
                        // mode and run the reader cleanup.
                        brRequests = null;
                    }
                    // The old archive is closed before any new hit is written.
                    if (zFile != null)
                    {
                        zFile.Close();
                        zFile = null;
                    }
                }
                #endregion
            }

        }

        /// <summary>
        /// This function closes the open files.
        /// </summary>
        public override void Close()
        {
            // Sessions ended by closing the day reach the stats collectors before these save.
            if (SessionManagerWriter != null)
                SessionManagerWriter.Close();
            // Closing the writer first lets sessions ended by the day's close reach the collectors
            // before they are flushed below.
            SessionManagerWriter = null;

            #region Stat Collection Cleanup
            // Each collector gets ChangeStatDay(MinValue), then Flush, then Dispose; setting it to
            // null lets Dispose and a later Close skip it.
            if (statsCollector != null)
            {
                statsCollector.ChangeStatDay(DateTime.MinValue);
                statsCollector.Flush();
                statsCollector.Dispose();
                statsCollector = null;
            }
            if (statsCollector_Spider != null)
            {
                statsCollector_Spider.ChangeStatDay(DateTime.MinValue);
                statsCollector_Spider.Flush();
                statsCollector_Spider.Dispose();
                statsCollector_Spider = null;
            }
            #endregion


            // Read-mode cleanup: closes the entry stream and reader and drops the loaded sessions.
            if (brRequests != null)
            {
                if (zipStream != null)
                    zipStream.Close();
                zipStream = null;

                brRequests.Close();
                brRequests = null;

                if (SessionManagerReader != null)
                    SessionManagerReader.Clear();
                SessionManagerReader = null;
            }

            // Write-mode cleanup: Finish completes the zip structure before the stream closes, and
            // only then is the temporary file copied over the day's file with zip validation.
            if (bwRequests != null)
            {
                zipStreamOut.Finish();
                zipStreamOut.Close();
                zipStreamOut = null;

                bwRequests.Close();
                bwRequests = null;

                FileHelper.CopyFileWithBackup(tempZipFileName, thisFileName, FileHelper.CopyFileValidation.Zip, false);
            }

            // zFile is still open here only in read mode, because the merge path closes it itself.
            if (zFile != null)
            {
                zFile.Close();
                zFile = null;
            }

            // Reset the day for the lookup support
            lookupSupporter.Day = DateTime.MinValue;
            // Clearing the names means a later Close or Open cannot reuse this day's paths.
            tempZipFileName = "";
            thisFileName = "";
        }
        /// <summary>
        /// This function reads the next record in the open file.
        /// </summary>
        /// <param name="theHit">out Hit</param>
        /// <param name="theEntry">out LogFileEntry</param>
        /// <param name="theSession">out SessionItemRecord</param>
        /// <returns>bool</returns>
        public bool ReadAll(out Hit theHit, out LogFileEntry theEntry, out SessionItemRecord theSession)
        {
            // A null tomorrowsReader makes ReadAll reload the shared reader for the next day
            // whenever a session is missing.
            return ReadAll(out theHit, out theEntry, out theSession, null);
        }

        /// <summary>
        /// Returns true for every hit it decodes, including hits without a session, which are
        /// counted as bad. Returns false at the end of the stream or once the reader has been
        /// closed. The out values are set to null first, so on false none of them hold a record.
        /// </summary>
        public bool ReadAll(out Hit theHit, out LogFileEntry theEntry, out SessionItemRecord theSession, SessionFileReader tomorrowsReader)
        {
            theHit = null;
            theEntry = null;
            theSession = null;
            try
            {
                theHit = new Hit();
                theHit.Load(brRequests);

                theEntry = new LogFileEntry();
                // The session is looked up by the SessionID stored in the hit.
                theSession = SessionManagerReader.GetSession(theHit.SessionID);

                if (theSession == null)
                {
                    // The session may be stored with the next day's data
                    if (tomorrowsReader == null)
                    {
                        // Loads the next day into the same reader, looks the session up, then
                        // reloads the current day, so every missing session costs two loads. A
                        // caller that passes tomorrowsReader avoids this.
                        SessionManagerReader.Load(thisDay.AddDays(1), details);
                        theSession = SessionManagerReader.GetSession(theHit.SessionID);
                        SessionManagerReader.Load(thisDay, details);
                    }
                    else
                    {
                        theSession = tomorrowsReader.GetSession(theHit.SessionID);
                    }
                }

                // The return value only reflects whether a session was found; the entry is still
                // returned in either case.
                bool added = FillTheEntry(ref theHit, ref theEntry, ref theSession);
                if (added)
                    GoodRecordCount++;
                else
                    BadRecordCount++;

                // Counts every decoded hit, good or bad.
                LineOffset++;
                return true;
                
            }
            catch (EndOfStreamException)
            {
                // Reaching the end of the entry is how reading normally stops.
                return false;
            }
            catch (ObjectDisposedException)
            {
                // Happens when reading after Close has closed the reader.
                return false;
            }
        }

        /// <summary>
        /// This function fills out the entry data objects.
        /// </summary>
        /// <param name="theHit">ref Hit</param>
        /// <param name="theEntry">ref LogFileEntry</param>
        /// <param name="theSession">ref SessionItemRecord</param>
        /// <returns>bool</returns>
        private bool FillTheEntry(ref Hit theHit, ref LogFileEntry theEntry, ref SessionItemRecord theSession)
        { 
            // Fills hit-level fields first. If a session is present, it adds the session-level
            // fields and also copies the session's IDs, cookie, server IP/port and query string
            // back into the hit, so the hit can be passed on to Reprocess with full data. Returns
            // false only when there is no session.
            theEntry.LogTime = theHit.LogTime;
            theEntry.URIStem = lookupSupporter.URIStems.GetValue(theHit.URIStemID);
            theEntry.ProtocolStatus = theHit.ProtocolStatus;
            theEntry.Win32Status = theHit.Win32Status;
            theEntry.BytesSent = theHit.BytesSent;
            theEntry.BytesReceived = theHit.BytesReceived;
            theEntry.TimeTakenMS = theHit.TimeTakenMS;

            theEntry.Referrer = lookupSupporter.Referrers.GetValue(theHit.ReferrerID);
            theEntry.CacheHit = theHit.CacheHit;
            theEntry.Method = theHit.Method;
            theEntry.UserName = lookupSupporter.Usernames.GetValue(theHit.UsernameID);
            theEntry.ProtocolVersion = theHit.ProtocolVersion;

            if (theSession != null)
            {
                theEntry.Cookie = theSession.FirstCookie;
                theEntry.ClientIP = lookupSupporter.ClientIPs.GetValue(theSession.ClientIPID);
                theEntry.URIQuery = theSession.MakeURIQuery(theHit.SessionHitIndex, lookupSupporter);

                // A ServerIPVal of 0 leaves ServerIP unset; any other value is converted through
                // the IPAddress(long) constructor.
                if (theSession.ServerIPVal != 0)
                    theEntry.ServerIP = new IPAddress(theSession.ServerIPVal).ToString();
                theEntry.ServerPort = theSession.ServerPort;
                theEntry.Host = lookupSupporter.Hosts.GetValue(theSession.HostID);
                theEntry.UserAgent = lookupSupporter.UserAgents.GetValue(theSession.UserAgentID);
                
                theEntry.ServerDNS = lookupSupporter.ServerDNS.GetValue(theSession.ServerDNSID);
                theEntry.ClientDNS = lookupSupporter.ClientDNS.GetValue(theSession.ClientDNSID);
                theEntry.SiteName = lookupSupporter.SiteNames.GetValue(theSession.SiteNameID);
                theEntry.ComputerName = lookupSupporter.ComputerNames.GetValue(theSession.ComputerNameID);

                // Writes the session data back into the hit so it matches the entry.
                theHit._URIQuery = theEntry.URIQuery;
                theHit.ClientDNSID = theSession.ClientDNSID;
                theHit.ClientIPID = theSession.ClientIPID;
                theHit.ComputerNameID = theSession.ComputerNameID;
                theHit.Cookie = theSession.FirstCookie;
                theHit.HostID = theSession.HostID;
                theHit.ServerDNSID = theSession.ServerDNSID;
                theHit.ServerIP = theEntry.ServerIP;
                theHit.ServerPort = theSession.ServerPort;
                theHit.SiteNameID = theSession.SiteNameID;
                theHit.UserAgentID = theSession.UserAgentID;

                return true;
            }
            else
            {
                // Without a session the entry holds only the hit-level fields.
                return false;
            }
        }
        /// <summary>
        /// This function reads and converts the next record into a w3c log file record.
        /// </summary>
        /// <returns>LogFileEntry</returns>
        public override LogFileEntry Read()
        {
            // Unlike ReadAll, this does not look in the next day, takes Cookie from the hit, and
            // counts lookup exceptions as bad instead of letting them propagate. It returns null
            // at the end of the stream.
            Hit theHit;
            LogFileEntry theEntry = null;

            try
            {
                theHit = new Hit();
                theHit.Load(brRequests);

                theEntry = new LogFileEntry();
                
                // Only the current day's sessions are searched.
                SessionItemRecord theSession = SessionManagerReader.GetSession(theHit.SessionID);

                theEntry.LogTime = theHit.LogTime;
                theEntry.URIStem = this.lookupSupporter.URIStems.GetValue(theHit.URIStemID);
                theEntry.ProtocolStatus = theHit.ProtocolStatus;
                theEntry.Win32Status = theHit.Win32Status;
                theEntry.BytesSent = theHit.BytesSent;
                theEntry.BytesReceived = theHit.BytesReceived;
                theEntry.TimeTakenMS = theHit.TimeTakenMS;

                theEntry.Referrer = lookupSupporter.Referrers.GetValue(theHit.ReferrerID);
                theEntry.CacheHit = theHit.CacheHit;
                theEntry.Method = theHit.Method;
                theEntry.UserName = lookupSupporter.Usernames.GetValue(theHit.UsernameID);
                // Cookie comes from the hit here, whereas FillTheEntry uses the session's
                // FirstCookie.
                theEntry.Cookie = theHit.Cookie;
                theEntry.ProtocolVersion = theHit.ProtocolVersion;

                if (theSession != null)
                {

                    // If a lookup throws, the entry is still returned, holding only the fields set
                    // before the failure.
                    try
                    {
                        theEntry.ClientIP = this.lookupSupporter.ClientIPs.GetValue(theSession.ClientIPID);

                        theEntry.URIQuery = theSession.MakeURIQuery(theHit.SessionHitIndex, lookupSupporter);
                        if (theSession.ServerIPVal != 0)
                            theEntry.ServerIP = new IPAddress(theSession.ServerIPVal).ToString();
                        theEntry.ServerPort = theSession.ServerPort;
                        theEntry.Host = lookupSupporter.Hosts.GetValue(theSession.HostID);
                        theEntry.UserAgent = lookupSupporter.UserAgents.GetValue(theSession.UserAgentID);

                        theEntry.ServerDNS = lookupSupporter.ServerDNS.GetValue(theSession.ServerDNSID);
                        theEntry.ClientDNS = lookupSupporter.ClientDNS.GetValue(theSession.ClientDNSID);
                        theEntry.SiteName = lookupSupporter.SiteNames.GetValue(theSession.SiteNameID);
                        theEntry.ComputerName = lookupSupporter.ComputerNames.GetValue(theSession.ComputerNameID);
                        GoodRecordCount++;
                    }
                    catch (Exception)
                    {
                        BadRecordCount++;
                    }
                }
                else
                {
                    BadRecordCount++;
                }

                // Counts every hit that decoded, even those counted as bad.
                LineOffset++;
            }
            catch (EndOfStreamException)
            {
            }
            catch (ObjectDisposedException)
            {
            }

            // Null when Load threw at the end of the stream, because theEntry is assigned only
            // after a hit loads.
            return theEntry;
        }
        
        /// <summary>
        /// Returns the raw hit with no session or lookup join, counting each one as good; returns
        /// null at the end of the stream or after Close.
        /// </summary>
        public Hit ReadSmarterLogEntry()
        {
            Hit theHit = null;
            try
            {
                theHit = new Hit();
                theHit.Load(brRequests);

                LineOffset++;
                GoodRecordCount++;
            }
            catch (EndOfStreamException)
            {
                theHit = null;
            }
            catch (ObjectDisposedException)
            {
                theHit = null;
            }
            return theHit;
        }

        /// <summary>
        /// This function writes a w3c log file entry as a Smarter Data Log Entry.
        /// </summary>
        /// <param name="entry">LogFileEntry</param>
        public override void Write(LogFileEntry entry)
        {
            // Create the hit object
            Hit theHit = new Hit(entry, this.lookupSupporter);

            // Process the session (if needed)
            SessionManagerWriter.Process(theHit, entry.URIStem);

            // Get the session object
            SessionItemRecord theSession = SessionManagerWriter.GetActiveSession(theHit.SessionIDString);

            #region Stat Collection Code
            // Session processing runs first so GetActiveSession can return the hit's session. Each
            // hit then feeds exactly one of the two collectors, based on the hit's spider flag.
            if (theHit.IsSpider)
            {
                statsCollector_Spider.Process(entry, theHit, theSession, details);
            }
            else
            {
                statsCollector.Process(entry, theHit, theSession, details);
            }
            #endregion

            // Save the hit object
            theHit.Save(bwRequests);

            // Requires a write-mode Open, since the session writer, collectors and bwRequests are
            // all used.
            LastEntryUTCDate = entry.LogTime;
        }

        /// <summary>
        /// Takes a hit, entry and session such as those from ReadAll, recomputes the spider flag
        /// from the entry's user agent and routes the hit to one collector. It requires an Open
        /// that has created the collectors.
        /// </summary>
        public void Reprocess(Hit theHit, LogFileEntry theEntry, SessionItemRecord theSession)
        {

            theHit.SetSpiderInfo(theEntry.UserAgent, lookupSupporter);
            if (theHit.IsSpider)
            {
                statsCollector_Spider.Process(theEntry, theHit, theSession, details);
            }
            else
            {
                statsCollector.Process(theEntry, theHit, theSession, details);
            }
        }

        /// <summary>
        /// This function checks if the current hit is a spider using the IIS Master List
        /// </summary>
        /// <param name="userAgent">string</param>
        /// <returns>bool</returns>
        public bool IsSpider(string userAgent)
        {

            // Any exception from the master list counts as not a spider, and the matched string is
            // discarded.
            bool isSpider = false;
            try
            {
                string matchstr = "";
                isSpider = MasterUserAgentList.instance.IsSpider(userAgent, out matchstr);
            }
            catch
            {
            }

            return isSpider;
        }

        #endregion
    }
}
