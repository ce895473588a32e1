/*
 * Maps a country code plus a region code to a region name, read lazily from GeoIPRegionCodes.txt
 * beside the executing assembly. The first Lookup loads the whole file into a static table keyed
 * "COUNTRY|REGION" in upper case; any key not in the table returns "N/A". The single-argument
 * overload expects the caller to have joined the two codes with '|' already.
 */
using System;
using System.IO;
using System.Collections;
using System.Reflection;
using System.Globalization;

namespace SStatSvc.Geo
{
	/// <summary>
	/// RegionCode provides lookup of country and region codes to full region names
	/// </summary>
	public class RegionCode
	{
		public static Hashtable codelist = null;

		private  RegionCode()
		{
		}
		public static string Lookup(string country, string region)
		{
			if (codelist == null)
				Load();
			// Both parts are uppercased with the invariant culture, matching how Load builds its
			// keys.
			object found = codelist[country.ToUpper(CultureInfo.InvariantCulture) + "|" + region.ToUpper(CultureInfo.InvariantCulture)];
			if (found == null) 
				return "N/A";

			return (string)found;
		}
		public static string Lookup(string countryAndRegion)
		{
			if (codelist == null)
				Load();
			object found = codelist[countryAndRegion.ToUpper(CultureInfo.InvariantCulture)];
			if (found == null) 
				return "N/A";

			return (string)found;
		}

		private  static void Load()
		{
			try
			{
				// The table is assigned before the file is read, so if reading fails, the entries
				// loaded so far stay and later lookups do not retry the load.
				codelist = new Hashtable();
				
				String line;
			
				string FilePath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPRegionCodes.txt");
				StreamReader readfile = new StreamReader(FilePath);
				while ((line = readfile.ReadLine()) != null)
				{
					// Limited to 3 parts so the name may itself contain commas: XX,01,"Name,
					// Extra" yields the key "XX|01" and the name "Name, Extra" once its quotes are
					// stripped.
					string[] origins = line.Split(new char[] { ',' }, 3);
					if (origins.Length == 3)
					{
						string country = origins[0].Trim().ToUpper(CultureInfo.InvariantCulture) + "|" + origins[1].Trim().ToUpper(CultureInfo.InvariantCulture);
						string region = origins[2].Trim();
						if (region.StartsWith("\"") && region.EndsWith("\"") && (region.Length > 2))
							region = region.Substring(1, region.Length - 2);
						// A duplicate key overwrites the earlier line, so the last occurrence
						// wins.
						codelist[country] = region;
					}
				}
				readfile.Close();
			}
			catch (Exception e)
			{
				SStatSvc.Utility.Log.Trace(e);
			}
		}
	}
}
