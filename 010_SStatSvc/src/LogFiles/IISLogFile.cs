/*
 * Reads and writes comma-separated IIS log lines, converting between them and LogFileEntry
 * objects. Open resets the counters and attaches a reader, a writer or both to one stream. Read
 * skips blank and unparseable lines until it can return an entry or reaches the end of the file.
 * Write turns an entry back into the same column layout. Date and time come in separate columns
 * and are kept in CurrentLogDate and CurrentLogTime, so a line with "-" in those columns reuses
 * the last values seen. CurrentPosition tracks an offset that Seek can later return to.
 */
using System;
using System.IO;
using System.Text;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Config;
using ICSharpCode.SharpZipLib;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.Utility;
using EvbeDex.Common;

namespace SStatSvc.LogFiles
{
    public class IISLogFile : LogFile
    {
        /// <summary>
        /// Starts as today's date in M/d/yy and midnight, used when the first parsed line has "-"
        /// for date or time.
        /// </summary>
        private string CurrentLogDate;
        private string CurrentLogTime;
        private long CurrentPosition;
        private Stream fs;
        private StreamReader sr;
        private StreamWriter sw;
        /// <summary>
        /// After Read this is the stream offset; after Write it is a running count of written
        /// characters plus line breaks.
        /// </summary>
        public long Position { get { return CurrentPosition; } }

        public IISLogFile(SiteSettings detailsIn) : base(detailsIn, "")
        {
            CurrentLogDate = DateTime.Now.ToString("M/d/yy");
            CurrentLogTime = "00:00:00";
        }

        /// <summary>
        /// Closes any file already open first, so one instance can be reused day after day, as the
        /// export loop does. Read mode opens an existing file; Write and ReadWrite create the file
        /// or truncate it.
        /// </summary>
        public void Open(string path, FileAccess access)
        {
            Close();
            LineOffset = 0;
            ThisPath = path;
            BadRecordCount = 0;
            GoodRecordCount = 0;
            CurrentPosition = 0;
            if (access == FileAccess.Read)
            {
                fs = FileHelper.SafeOpenFile(path, FileMode.Open, access);
            }
            else
            {
                fs = FileHelper.SafeOpenFile(path, FileMode.Create, access);
            }
            if (access == FileAccess.Read || access == FileAccess.ReadWrite)
            {
                sr = new LogLineReader(fs);
            }
            if (access == FileAccess.Write || access == FileAccess.ReadWrite)
            {
                sw = new StreamWriter(fs);
            }
        }

        public override void Close()
        {
            // The writer goes first: its buffered lines are flushed before the shared stream closes.
            if (sw != null)
            {
                sw.Close();
                sw = null;
            }
            if (sr != null)
            {
                sr.Close();
                sr = null;
            }
            if (fs != null)
            {
                fs.Close();
                fs = null;
            }
        }

        public override LogFileEntry Read()
        {
            LogFileEntry entry = null;
            String line;

            // Returns null when the file was not opened for reading.
            if (sr == null) return null;
            do
            {

                line = sr.ReadLine();
                if (line == null)
                {
                    return null;
                }
                // NUL characters become spaces so they count as whitespace for the blank-line
                // check and for trimming.
                line = line.Replace('\0', ' ');

                // A blank line is joined to the lines after it until something non-blank appears.
                // For example, lines "", "" and "a,b" become "\r\n\r\na,b", which
                // CleanAndSplitLine trims to "a,b". Reaching the end of the file here returns
                // null.
                while (line.Trim().Length == 0)
                {
                    String tempLine = sr.ReadLine();
                    if (tempLine == null) return null;

                    tempLine = tempLine.Replace('\0', ' ');
                    line = line + "\r\n" + tempLine;
                }

                // The byte offset after the line, which Seek takes when a file is resumed.
                CurrentPosition = sr.BaseStream.Position;
                // Counts each logical line, including rejected ones.
                LineOffset++;
                string[] lineParts = CleanAndSplitLine(line);
                if (lineParts != null && lineParts.Length > 0)
                {
                    entry = ImportLine(lineParts, line);
                }
            } while (entry == null);

            return entry;
        }

        private LogFileEntry ImportLine(string[] parts, string line)
        {
            LogFileEntry entry = null;
            try
            {
                // A written line such as "ip, host, date, time, -, -, ..., query," splits into 16
                // parts because of its trailing comma, which meets this minimum.
                if (parts.Length >= 16)
                {
                    //Now parse the line into pieces.
                    entry = ParseLogLine(parts);

                    if (entry.ClientIP.Length > 0)
                    {
                        Lookup_ClientIP.GetIPAddress(entry.ClientIP);
                    }
                    if (entry.ServerIP.Length > 0)
                    {
                        Lookup_ClientIP.GetIPAddress(entry.ServerIP);
                    }

                    GoodRecordCount++;
                }
                else
                {
                    // Lines with too few columns are counted as bad.
                    if (line.Length != 0) BadRecordCount++;
                }

            }
            catch (Exception)
            {
                // Any parse failure, such as DateTime.Parse rejecting the date, counts as bad and
                // returns null, so Read moves on to the next line.
                BadRecordCount++;
                entry = null;
            }

            return entry;
        }

        public void Seek(long pos)
        {
            if (sr == null || sr.BaseStream == null) return;
            sr.BaseStream.Seek(pos, SeekOrigin.Begin);
            CurrentPosition = pos;
        }

        public override void Write(LogFileEntry entry)
        {
            StringBuilder sb = new StringBuilder();
            // LogTime is treated as UTC and written as local time, which is the reverse of
            // ParseLogLine. Columns 4 and 5 are always "-", and the line ends with a comma.
            sb.AppendFormat("{0}, {1}, {2:M/d/yy}, {2:HH:mm:ss}, -, -, {3}, {4}, {5}, {6}, {7}, {8}, {9}, {10}, {11},"
                , Clean(entry.ClientIP)
                , Clean(entry.Host)
                , DateTime.SpecifyKind(entry.LogTime, DateTimeKind.Utc).ToLocalTime()
                , Clean(entry.ServerIP)
                , Clean(entry.TimeTakenMS.ToString())
                , Clean(entry.BytesReceived.ToString())
                , Clean(entry.BytesSent.ToString())
                , Clean(entry.ProtocolStatus.ToString())
                , Clean(entry.Win32Status.ToString())
                , ProtocolMethodToString(entry.Method)
                , Clean(entry.URIStem)
                , CleanQuery(entry.URIQuery)
                );
            sw.WriteLine(sb.ToString());
            LineOffset++;
            // Counts characters, not encoded bytes, plus two for the line break; a 100-character
            // line advances the position by 102.
            CurrentPosition += sb.ToString().Length + 2;
        }

        /// <summary>
        /// Trims, turns tabs into spaces, collapses runs of spaces and splits on commas. For
        /// example, "a,\t b" becomes "a, b" and splits into "a" and " b"; the parts are trimmed
        /// again later. The loop repeats until a pass no longer shortens the line, so four spaces
        /// shrink to one over two passes.
        /// </summary>
        private static string[] CleanAndSplitLine(string line)
        {
            line = line.Trim();

            if (line.Length == 0)
            {
                return null;
            }

            line = line.Replace('\t', ' ');

            while (true)
            {
                string newLine = line.Replace("  ", " ");
                if (newLine.Length == line.Length) break;
                line = newLine;
            }


            return line.Split(',');
        }

        private LogFileEntry ParseLogLine(string[] parts)
        {
            LogFileEntry entry = new LogFileEntry();

            //Convert each log item into a log item entry and place it into the line entry.
            string item;
            for (int i = 0; i < parts.Length; i++)
            {
                item = parts[i].Trim();
                // A "-" field is skipped, so the matching entry field keeps its default value.
                if (item.Length <= 1 && item == "-") continue;

                //Warning: If an entry does not exist that was declared in the header, then 
                //  it will stay at default values.
                switch (i)
                {
                    case 0:
                        entry.ClientIP = item;
                        break;
                    case 1:
                        entry.Host = item;
                        break;
                    case 2:
                        // The date and time go into shared state rather than into the entry, so a
                        // later line with "-" there inherits them.
                        CurrentLogDate = item;
                        break;
                    case 3:
                        CurrentLogTime = item;
                        break;
                    case 6:
                        entry.ServerIP = item;
                        break;
                    case 7:
                        entry.TimeTakenMS = SimpleParseInt32(item);
                        break;
                    case 8:
                        entry.BytesReceived = SimpleParseInt32(item);
                        break;
                    case 9:
                        entry.BytesSent = SimpleParseInt32(item);
                        break;
                    case 10:
                        entry.ProtocolStatus = SimpleParseInt16(item);
                        break;
                    case 11:
                        entry.Win32Status = SimpleParseInt64(item);
                        break;
                    case 12:
                        entry.Method = StringToProtocolMethod(item);
                        break;
                    case 13:
                        entry.URIStem = item;
                        break;
                    case 14:
                        entry.URIQuery = item;
                        break;
                }
            }
            // Parsed with the current culture as local time and converted to UTC; an unparseable
            // value throws, and ImportLine counts the line as bad.
            entry.LogTime = DateTime.Parse(CurrentLogDate + " " + CurrentLogTime).ToUniversalTime();

            return entry;
        }
    }
}
