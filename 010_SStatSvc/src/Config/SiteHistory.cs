/*
 * Keeps the per-site record of processed log files in an XML file in the site directory. Load
 * reads that file into Entries, keyed by lowercased file name, and hands files without a
 * SiteHistory root to LoadOldFormat's DataSet reader. Save writes the history back in stages: a
 * weekday backup, then a validated ".new" copy, then a copy over the main file. AssertLoaded loads
 * on first use and reloads whenever the file's write time is newer than the one recorded at the
 * last load. Load and Save serialize on HistoryLocker, and repeated load or save failures send an
 * error email and can set the server-wide GatherPaused flag.
 */
using System;
using System.Collections;
using System.IO;
using System.Data;
using System.Xml;
using System.Collections.Specialized;
using System.Text;
using System.Threading;
using RalveLia.Config;
using System.Globalization;

namespace SStatSvc.Config
{
	public class SiteHistory
	{
        /// <summary>
        /// Round-trip mask for LastTimeStamp: seven fraction digits keep full tick precision, and
        /// zzz stores the local UTC offset; the quoted separators are written literally whatever
        /// the culture.
        /// </summary>
        private const string TIMESTAMPMASK = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffzzz";
        /// <summary>
        /// Mask for the site's FirstEntry and LastEntry, to the second and without an offset; Save
        /// writes with it and Load parses with it, so the text round-trips.
        /// </summary>
        private const string TIMEMASK = "yyyy'-'MM'-'dd HH':'mm':'ss";

		#region Declarations

		public int SiteID = 0;
		public string SiteDirectory = "";
		/// <summary>
		/// Keyed by the lowercased log file name, and the list also compares keys
		/// case-insensitively; Add throws on a duplicate name, so a file that lists the same log
		/// twice fails to load.
		/// </summary>
		public SortedList Entries = CollectionsUtil.CreateCaseInsensitiveSortedList();
		/// <summary>
		/// MinValue means no entry has been recorded; Load resets both values to it before reading.
		/// </summary>
		public DateTime FirstEntry = DateTime.MinValue;
		public DateTime LastEntry = DateTime.MinValue;
		/// <summary>
		/// Set when a load completes, including when no file exists yet; Save requires it, and
		/// AssertLoaded uses it to decide between a first load and a change check.
		/// </summary>
		private bool IsLoaded = false;
        /// <summary>
        /// Serializes Load and Save; LoadOldFormat takes no lock of its own and is covered only
        /// when it is reached from inside Load.
        /// </summary>
        object HistoryLocker = "HistoryLocker";
        /// <summary>
        /// Write time of the main file at the end of the last load, which AssertLoaded compares
        /// against; Save does not update it, so the first AssertLoaded after a Save reloads the
        /// file just written.
        /// </summary>
        DateTime LastFileChangeDate = DateTime.MinValue;
        /// <summary>
        /// Selects SiteReprocess.xml instead of SiteConfig.xml, so a reprocessing run reads and
        /// writes its own history file.
        /// </summary>
        bool IsStatsReprocess = false;

		#endregion //Declarations

		#region Constructors

		public SiteHistory(int SiteIDIn,string SiteDirectoryIn,bool IsStatsReprocessIn)
		{
            this.IsStatsReprocess = IsStatsReprocessIn;
			this.SiteID = SiteIDIn;
			this.SiteDirectory = SiteDirectoryIn;
		}

        public string MainFileName
        {
            get
            {
                if (this.IsStatsReprocess)
                    return Path.Combine(this.SiteDirectory, "SiteReprocess.xml");
                else
                    return Path.Combine(this.SiteDirectory, "SiteConfig.xml");
            }
        }

		/// <summary>
		/// Reads the older layout through a DataSet; the embedded SiteConfig.xsd schema is read
		/// first so that ReadXml fills tables of the expected shape.
		/// </summary>
		public void LoadOldFormat()
		{
			DataSet historyds = new DataSet("SiteHistory");
			historyds.ReadXmlSchema(Resources.ResourceTextFile.GetResourceStream("SiteConfig.xsd"));
			
			if (File.Exists(this.MainFileName))
			{
				try
				{
					historyds.ReadXml(this.MainFileName);
				}
                catch (Exception ex)
                {
                    Utility.Log.Trace(ex);
                    // Recovery runs only while gathering is not paused; when it is already paused
                    // the error is only logged, and loading carries on with whatever the DataSet
                    // holds.
                    if (ServerSettings.Settings.GatherPaused == 0)
                    {
                        try
                        {
                            // Restores the main file from ".new", the copy that Save writes and
                            // validates before committing it, then reads again.
                            File.Copy(this.MainFileName + ".new", this.MainFileName, true);
                            Thread.Sleep(50);
                            historyds.ReadXml(this.MainFileName);
                        }
                        catch
                        {
                            ServerSettings.Settings.SendErrorEmail("ERROR: Load SiteHistory file failed for " + this.MainFileName  + ".  Server gathering paused on Server " + Utility.Constants.MachineName + ".", ex.ToString());
                            // Gathering is paused only when an error address is configured, so a
                            // failed load without one is raised to the caller instead.
                            if (ServerSettings.Settings.ErrorEmail.Length > 0)
                            {
                                ServerSettings.Settings.GatherPaused = -1;
                                ServerSettings.Settings.Save();
                            }
                            else
                            {
                                this.IsLoaded = false;
                                // Rethrows the exception from the recovery attempt and leaves
                                // IsLoaded false, so the next AssertLoaded tries a full load
                                // again.
                                throw;
                            }
                        }
                    }
                }
			}

			if(historyds.Tables["Site"].Rows.Count > 0)
			{
				DataRow r = historyds.Tables["Site"].Rows[0];
				// DateTime.Parse follows the current culture; if either value fails to parse, both
				// fall back to MinValue rather than keeping one of them.
				try
				{
					if (r.IsNull("FirstEntry") == false && r["FirstEntry"].ToString().Length > 0)
						FirstEntry = DateTime.Parse(r["FirstEntry"].ToString());
					if (r.IsNull("LastEntry") == false && r["LastEntry"].ToString().Length > 0)
						LastEntry = DateTime.Parse(r["LastEntry"].ToString());
				}
				catch
				{
					FirstEntry = DateTime.MinValue;
					LastEntry = DateTime.MinValue;
				}
			}

			// Needed when LoadOldFormat is called directly, because only Load clears the list
			// beforehand.
			Entries.Clear();
            SiteHistoryEntry she;
			foreach(DataRow r in historyds.Tables["LogFile"].Rows)
			{
				she = new SiteHistoryEntry();
				she.FillFromDSRow(r);
                // Uses the same lowercased key as Load, but unlike Load it also adds rows whose
                // file name is empty.
                Entries.Add(she.FileName.ToLower(), she);
			}
			historyds.Dispose();

			this.IsLoaded = true;
            // A missing file records MinValue, so a file that appears later counts as newer in
            // AssertLoaded.
            if (File.Exists(this.MainFileName))
                this.LastFileChangeDate = File.GetLastWriteTime(this.MainFileName);
            else
                this.LastFileChangeDate = DateTime.MinValue;
		}

		public void Load()
		{
            lock (this.HistoryLocker)
            {
                // Everything is reset first, so a missing file, or a file with no LogFile
                // elements, leaves an empty history with IsLoaded true.
                LastFileChangeDate = DateTime.MinValue;
                this.FirstEntry = DateTime.MinValue;
                this.LastEntry = DateTime.MinValue;
                this.Entries.Clear();

                if (!File.Exists(this.MainFileName))
                {
                    IsLoaded = true;
                    return;
                }

                // The whole file is read as ASCII and kept in memory, first to pick the format and
                // then to parse it.
                StreamReader sr = new StreamReader(this.MainFileName, System.Text.Encoding.ASCII);
                string fileofsite = sr.ReadToEnd();
                sr.Close();

                // Files written by Save have a SiteHistory root; any other file goes to
                // LoadOldFormat, which reads the file again from disk.
                if (fileofsite.IndexOf("<SiteHistory") == -1)
                {
                    //old format
                    this.LoadOldFormat();
                    return;
                }

                MemoryStream ms = new MemoryStream(System.Text.Encoding.ASCII.GetBytes(fileofsite), false);
                XmlTextReader reader = new XmlTextReader(ms);

                string attr;
                SiteHistoryEntry she;
                while (reader.Read())
                {
                    // Only Site and LogFile elements are read; the loop passes over every other
                    // node without acting on it.
                    if (reader.NodeType == XmlNodeType.Element && reader.Name == "Site")
                    {
                        attr = reader.GetAttribute("FirstEntry");
                        // A missing attribute gives MinValue; a present one must match TIMEMASK
                        // exactly, or ParseExact throws out of Load.
                        if (attr == null)
                            this.FirstEntry = DateTime.MinValue;
                        else this.FirstEntry = System.DateTime.ParseExact(attr, TIMEMASK, System.Globalization.CultureInfo.CurrentCulture);

                        attr = reader.GetAttribute("LastEntry");
                        if (attr == null)
                            this.LastEntry = DateTime.MinValue;
                        else this.LastEntry = System.DateTime.ParseExact(attr, TIMEMASK, System.Globalization.CultureInfo.CurrentCulture);
                    }
                    else if (reader.NodeType == XmlNodeType.Element && reader.Name == "LogFile")
                    {
                        she = new SiteHistoryEntry();

                        she.FileName = DataHelper.SafeString(reader.GetAttribute("FileName"), "");
                        she.Archived = DataHelper.SafeBool(reader.GetAttribute("Archived"), false);
                        // Attribute names are the short forms that Save writes: Offset, Rows, OK
                        // and BAD map to LastFilePosition, LinesProcessed, LinesParsed and
                        // LinesSkipped.
                        she.LastFilePosition = DataHelper.SafeLong(reader.GetAttribute("Offset"), 0);
                        she.LinesProcessed = DataHelper.SafeInt(reader.GetAttribute("Rows"), 0);
                        she.LinesParsed = DataHelper.SafeInt(reader.GetAttribute("OK"), 0);
                        she.LinesSkipped = DataHelper.SafeInt(reader.GetAttribute("BAD"), 0);

                        attr = reader.GetAttribute("LastTimeStamp");
                        if (attr == null)
                            she.LastTimeStamp = DateTime.MinValue;
                        else 
                            she.LastTimeStamp = System.DateTime.ParseExact(attr, TIMESTAMPMASK, System.Globalization.CultureInfo.CurrentCulture);

                        she.LastFieldDefinition = DataHelper.SafeString(reader.GetAttribute("LastFieldDefinition"), "");

                        // Entries without a file name are dropped, since the name is the key.
                        if (she.FileName.Length > 0)
                            this.Entries.Add(she.FileName.ToLower(), she);
                    }
                    else
                        continue;
                }
                reader.Close();
                ms.Close();

                this.IsLoaded = true;
                // Recorded after parsing, so AssertLoaded can detect a later write by another
                // process or server.
                this.LastFileChangeDate = File.GetLastWriteTime(this.MainFileName);
            }
		}

		/// <summary>
		/// Serializes the whole history into memory first, then writes it to disk in two stages,
		/// each with its own retry loop: a validated ".new" file, then a copy of that file over the
		/// main file.
		/// </summary>
		public void Save()
		{
			int ii;
			FileStream fs = null;
			MemoryStream ms = new MemoryStream();
			XmlTextWriter tw = new XmlTextWriter(ms, System.Text.Encoding.ASCII);

			// Stops a history that was never loaded, and so is empty, from overwriting the file on
			// disk.
			if (!this.IsLoaded)
				throw new Exception("Save() called before Load() in SiteHistory.cs");

            lock (this.HistoryLocker)
            {

                //Root
                tw.Formatting = Formatting.Indented;
                // The true argument adds standalone="yes" to the declaration;
                // IsValidSiteHistoryFile later requires the text to start with "<?xml".
                tw.WriteStartDocument(true);
                tw.WriteStartElement("SiteHistory");

                tw.WriteStartElement("Site");
                // MinValue is written in the same mask as any other value, and Load parses it back
                // to MinValue.
                tw.WriteAttributeString("FirstEntry", this.FirstEntry.ToString(TIMEMASK));
                tw.WriteAttributeString("LastEntry", this.LastEntry.ToString(TIMEMASK));
                tw.WriteEndElement();

                foreach (SiteHistoryEntry sh in this.Entries.Values)
                {
                    tw.WriteStartElement("LogFile");
                    tw.WriteAttributeString("FileName", sh.FileName);
                    tw.WriteAttributeString("Archived", sh.Archived.ToString());
                    tw.WriteAttributeString("Offset", sh.LastFilePosition.ToString());
                    tw.WriteAttributeString("Rows", sh.LinesProcessed.ToString());
                    tw.WriteAttributeString("OK", sh.LinesParsed.ToString());
                    tw.WriteAttributeString("BAD", sh.LinesSkipped.ToString());
                    tw.WriteAttributeString("LastTimeStamp", sh.LastTimeStamp.ToString(TIMESTAMPMASK));
                    tw.WriteAttributeString("LastFieldDefinition", sh.LastFieldDefinition);
                    tw.WriteEndElement();
                }

                tw.WriteEndElement();
                tw.WriteEndDocument();
                tw.Flush();

                //STEP 1: Write to a new file
                string SiteHistoryFileNew = this.MainFileName + ".new";
                // Rotating backup per weekday: DayOfWeek runs from 0 for Sunday to 6 for Saturday,
                // so on a Wednesday the name ends in ".b03" and each weekday's backup is
                // overwritten a week later.
                string SiteHistoryFileExtra = string.Format("{0}.b0{1}", this.MainFileName, (int)System.DateTime.Now.DayOfWeek);
                ii = 0;
                while (true)
                {
                    try
                    {
                        // Recreates the site directory if it is missing, before any file is
                        // opened.
                        Directory.CreateDirectory(Path.GetDirectoryName(this.MainFileName));
                        // Backup failures are ignored; only the ".new" write below decides whether
                        // the attempt succeeded.
                        try
                        {
                            //To create extra SiteHistory
                            ms.Seek(0, SeekOrigin.Begin);
                            fs = new FileStream(SiteHistoryFileExtra, FileMode.Create);
                            ms.WriteTo(fs);
                            ms.Flush();
                            fs.Flush();
                            fs.Close();
                        }
                        catch
                        {
                        }

                        ms.Seek(0, SeekOrigin.Begin);
                        fs = new FileStream(SiteHistoryFileNew, FileMode.Create);
                        ms.WriteTo(fs);
                        ms.Flush();
                        fs.Flush();
                        fs.Close();

                        // Reading the file back and checking its first and last markers catches a
                        // write that ended early.
                        if (!this.IsValidSiteHistoryFile(SiteHistoryFileNew))
                            throw new Exception(SiteHistoryFileNew + " could not be validated after write.");

                        break;
                    }
                    catch (Exception ex)
                    {
                        Utility.Log.Trace(ex);
                        // Retry schedule, traced: failures with ii 0 to 9 retry ".new" (11
                        // attempts in all), failures with ii 10 to 19 retry as ".new2" (10
                        // attempts), and 20 to 29 as ".new3" (10 attempts); the failure at ii 30
                        // gives up, and every retry waits 50 ms.
                        if (ii < 10)
                        {
                            ii++;
                            Thread.Sleep(50);
                            continue;
                        }
                        if (ii < 20)
                        {
                            SiteHistoryFileNew = this.MainFileName + ".new2";
                            ii++;
                            Thread.Sleep(50);
                            continue;
                        }
                        if (ii < 30)
                        {
                            SiteHistoryFileNew = this.MainFileName + ".new3";
                            ii++;
                            Thread.Sleep(50);
                            continue;
                        }

                        string message = "ERROR: Could not save SiteHistory file " + SiteHistoryFileNew + ".  As a precaution, this server has been paused.  A reboot may be the best way to solve any file locking problems that may be present.\r\n\r\n";

                        //send auto-pause email
                        if (ServerSettings.Settings.ErrorEmail.Length > 0)
                        {
                            string message2 = "Server gathering auto-paused on Server " + Utility.Constants.MachineName + ".  To start the server, fix the problem as explained above and then modify the ServerSettings.xml file, changing the ServerPaused value from -1 to 0.\r\n\r\n";
                            ServerSettings.Settings.SendErrorEmail("Server " + Utility.Constants.MachineName + " auto-paused - details in this message", message + message2 + ex.ToString());
                            ServerSettings.Settings.GatherPaused = -1;
                            ServerSettings.Settings.Save();
                        }

                        ms.Close();

                        throw new Exception(message);
                    }
                }
                // SiteHistoryFileNew now names whichever of ".new", ".new2" or ".new3" was written
                // and validated last, and that file is what gets committed.
                ms.Close();

                //STEP 2: Commit to the main file
                ii = 0;
                while (true)
                {
                    try
                    {
                        // Overwrites the main file from the validated copy; there are up to 21
                        // attempts, 100 ms apart, before giving up.
                        File.Copy(SiteHistoryFileNew, this.MainFileName, true);
                        if (!this.IsValidSiteHistoryFile(this.MainFileName))
                            throw new Exception(this.MainFileName + " could not be validated after commit.  Please copy " + SiteHistoryFileNew + " to " + this.MainFileName + ".");
                        break;
                    }
                    catch (Exception ex)
                    {
                        Utility.Log.Trace(ex);
                        if (ii < 20)
                        {
                            ii++;
                            Thread.Sleep(100);
                            continue;
                        }

                        // The validated copy stays on disk, so the message can point to a manual
                        // copy.
                        string message = "ERROR: Could not commit SiteHistory file " + this.MainFileName + ".  You need to manually copy " + SiteHistoryFileNew + " to " + this.MainFileName + " before this site will start processing log files again.\r\n\r\n";
                        if (ServerSettings.Settings.ErrorEmail.Length > 0)
                        {
                            string message2 = "Server gathering auto-paused on Server " + Utility.Constants.MachineName + ".  To start the server, fix the problem as explained above and then modify the ServerSettings.xml file, changing the ServerPaused value from -1 to 0.\r\n\r\n";
                            ServerSettings.Settings.SendErrorEmail("Server " + Utility.Constants.MachineName + " auto-paused - details in this message", message + message2 + ex.ToString());
                            ServerSettings.Settings.GatherPaused = -1;
                            ServerSettings.Settings.Save();
                        }

                        throw new Exception(message);
                    }
                }
            }
		}

        /// <summary>
        /// Completeness check only: the trimmed text must start with the XML declaration and end
        /// with the closing SiteHistory tag; a file that cannot be opened throws, and the callers'
        /// retry loops catch that.
        /// </summary>
        protected bool IsValidSiteHistoryFile(string filename)
        {
            StreamReader sr = null;
            sr = new StreamReader(filename, System.Text.Encoding.ASCII);
            string wholefile = sr.ReadToEnd().Trim();
            sr.Close();
            return (wholefile.StartsWith("<?xml") && wholefile.EndsWith("</SiteHistory>"));
        }


		/// <summary>
		/// Loads on the first call; later it reloads only when the file exists and was written
		/// after the last load, so a file that disappears leaves the in-memory history in place.
		/// </summary>
		public void AssertLoaded()
		{
			if(this.IsLoaded == false)
				this.Load();
            else
            {
                //Reload if the file was updated on disk.  Useful in multi-server environment.
                if (File.Exists(this.MainFileName) && File.GetLastWriteTime(this.MainFileName) > this.LastFileChangeDate)
                    this.Load();
            }
		}
		#endregion //Methods
	}
}
