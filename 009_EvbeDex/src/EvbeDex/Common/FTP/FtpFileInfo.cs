/*
 * Turns one line of an FTP LIST reply into a name, size, date and directory flag. It tries the
 * Unix pattern first and the DOS pattern second, and entries then compare by date and name so that
 * a list of them can be sorted.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;

namespace EvbeDex.Common.FTP
{
	/// <summary>
	/// One entry of an FTP directory listing (LIST), in Unix "ls -l" or in DOS/IIS form. Entries
	/// sort by date, then by name.
	/// </summary>
	public class FtpFileInfo : IComparable
	{
		/// <summary>
		/// Unix form: a type letter, nine or more mode characters, a link count, an owner, an
		/// optional group, the size, month and day, then a time for recent entries or a year for
		/// older ones, and finally the name.
		/// </summary>
		private static readonly Regex UnixLine = new Regex(@"^(?<type>[-dlbcps])\S{9}\S*\s+\d+\s+\S+\s+(?:\S+\s+)?(?<size>\d+)\s+(?<month>[A-Za-z]{3})\s+(?<day>\d{1,2})\s+(?<time>\d{1,2}:\d{2}|\d{4})\s(?<name>.+)$");
		private static readonly Regex DosLine = new Regex(@"^(?<date>\d{1,2}-\d{1,2}-\d{2,4})\s+(?<time>\d{1,2}:\d{2}\s*(?:[AaPp][Mm])?)\s+(?<size><DIR>|\d+)\s+(?<name>.+)$");
		private static readonly string[] DosFormats = { "MM-dd-yy h:mmtt", "MM-dd-yyyy h:mmtt", "MM-dd-yy H:mm", "MM-dd-yyyy H:mm" };

		public string FileName = "";
		public long FileSize;
		public DateTime FileDate = DateTime.MinValue;
		public bool IsDirectory;

		/// <summary>
		/// Reads one listing line; a line of neither form throws FormatException.
		/// </summary>
		public void Parse(string line)
		{
			Match m = UnixLine.Match(line);
			if (m.Success)
			{
				IsDirectory = m.Groups["type"].Value == "d";
				FileSize = long.Parse(m.Groups["size"].Value, CultureInfo.InvariantCulture);
				FileName = m.Groups["name"].Value.TrimStart();
				// A link line such as 'a -> b' keeps only the link's own name, 'a'.
				if (m.Groups["type"].Value == "l" && FileName.Contains(" -> "))
				{
					FileName = FileName.Substring(0, FileName.IndexOf(" -> "));
				}
				string time = m.Groups["time"].Value;
				string date = m.Groups["month"].Value + " " + m.Groups["day"].Value;
				if (time.Contains(":"))
				{
					// Recent entries give no year: this year, unless that lies in the future.
					DateTime now = DateTime.Now;
					FileDate = DateTime.ParseExact(date + " " + now.Year + " " + time, "MMM d yyyy H:mm", CultureInfo.InvariantCulture);
					// A day of slack allows for clock differences. For example, on 2 January the
					// line 'Dec 30 14:00' first parses to this December, which lies ahead, and is
					// moved back a year.
					if (FileDate > now.AddDays(1))
					{
						FileDate = FileDate.AddYears(-1);
					}
				}
				else
				{
					FileDate = DateTime.ParseExact(date + " " + time, "MMM d yyyy", CultureInfo.InvariantCulture);
				}
				return;
			}
			m = DosLine.Match(line);
			if (!m.Success)
			{
				throw new FormatException("Not a directory listing line: " + line);
			}
			IsDirectory = m.Groups["size"].Value == "<DIR>";
			FileSize = IsDirectory ? 0 : long.Parse(m.Groups["size"].Value, CultureInfo.InvariantCulture);
			FileName = m.Groups["name"].Value;
			// '2:05 pm' becomes '2:05PM' so that the 12-hour 'tt' formats accept it.
			string dosTime = m.Groups["time"].Value.Replace(" ", "").ToUpperInvariant();
			FileDate = DateTime.ParseExact(m.Groups["date"].Value + " " + dosTime, DosFormats, CultureInfo.InvariantCulture, DateTimeStyles.None);
		}

		public int CompareTo(object obj)
		{
			FtpFileInfo other = (FtpFileInfo)obj;
			int byDate = FileDate.CompareTo(other.FileDate);
			// Entries with equal dates fall back to name order, ignoring case.
			return byDate != 0 ? byDate : string.Compare(FileName, other.FileName, StringComparison.OrdinalIgnoreCase);
		}
	}
}
