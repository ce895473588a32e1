using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace EvbeDex.Common.Geographics
{
	/// <summary>
	/// Names for GeoIP region codes. A region code is the two-letter country code followed by the
	/// region's own code, e.g. "USCA". The names are read from GeoIPCountryCodes.txt ("CC,Name")
	/// and GeoIPRegionCodes.txt ("CC,RR,Name") in FilePath; unknown codes give "N/A".
	/// </summary>
	public static class Geo
	{
		private static string filePath = AppDomain.CurrentDomain.BaseDirectory;
		private static Dictionary<string, string> countries;
		private static Dictionary<string, string> regions;
		private static readonly object loadLock = new object();

		/// <summary>
		/// The folder holding the code files. Setting it makes the files load again.
		/// </summary>
		public static string FilePath
		{
			get { return filePath; }
			set
			{
				lock (loadLock)
				{
					filePath = value;
					countries = null;
					regions = null;
				}
			}
		}

		public static string RegionCodeToCountryName(string regionCode)
		{
			if (regionCode == null || regionCode.Length < 2)
				return "N/A";
			return Lookup(ref countries, "GeoIPCountryCodes.txt", 2, regionCode.Substring(0, 2));
		}

		public static string RegionCodeToRegionName(string regionCode)
		{
			if (regionCode == null || regionCode.Length < 3)
				return "N/A";
			return Lookup(ref regions, "GeoIPRegionCodes.txt", 3, regionCode.Substring(0, 2) + "|" + regionCode.Substring(2));
		}

		private static string Lookup(ref Dictionary<string, string> table, string fileName, int fields, string key)
		{
			lock (loadLock)
			{
				if (table == null)
					table = Load(Path.Combine(filePath ?? "", fileName), fields);
				string name;
				return table.TryGetValue(key.ToUpper(CultureInfo.InvariantCulture), out name) ? name : "N/A";
			}
		}

		/// <summary>
		/// Reads "code[,code],name" lines; the codes are joined with '|' into the key and a quoted
		/// name loses its quotes. A missing or unreadable file gives an empty table.
		/// </summary>
		private static Dictionary<string, string> Load(string path, int fields)
		{
			var table = new Dictionary<string, string>();
			try
			{
				foreach (string line in File.ReadAllLines(path))
				{
					string[] parts = line.Split(new[] { ',' }, fields);
					if (parts.Length < fields)
						continue;
					string key = parts[0].Trim().ToUpper(CultureInfo.InvariantCulture);
					if (fields == 3)
						key += "|" + parts[1].Trim().ToUpper(CultureInfo.InvariantCulture);
					string name = parts[fields - 1].Trim();
					if (name.Length > 2 && name.StartsWith("\"") && name.EndsWith("\""))
						name = name.Substring(1, name.Length - 2);
					table[key] = name;
				}
			}
			catch (IOException) { }
			catch (UnauthorizedAccessException) { }
			return table;
		}
	}
}
