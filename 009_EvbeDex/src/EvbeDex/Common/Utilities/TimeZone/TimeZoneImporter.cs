/*
 * Turns a fixed table of numbered zones into the project's TimeZoneInfo wrappers, each holding an
 * index, a display name and a framework System.TimeZoneInfo. ImportDefaults builds the wrapped
 * list once, resolving each row through FindZone, and hands out copies of it. GetValidTimeZone
 * looks a zone up by index and falls back to the machine's zone or to DefaultIndex.
 * GetSystemTimeZone works the other way, matching the machine's zone to a row by id and then by
 * base offset. All of these read Zones rows by column position, so the column order must not
 * change.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EvbeDex.Common.Utilities.TimeZone
{
	/// <summary>
	/// The list of time zones by Windows time zone index. Each zone is taken from the system's
	/// time zone data (IANA or Windows id); where the system lacks it, a zone with the fixed base
	/// offset stands in.
	/// </summary>
	public static class TimeZoneImporter
	{
		/// <summary>
		/// The index given when a stored index is unknown: GMT.
		/// </summary>
		public const int DefaultIndex = 85;

		// index, Windows id, IANA id, base offset in minutes, display name
		private static readonly object[][] Zones =
		{
			new object[] { 0, "Dateline Standard Time", "Etc/GMT+12", -720, "(GMT-12:00) International Date Line West" },
			new object[] { 1, "Samoa Standard Time", "Pacific/Pago_Pago", -660, "(GMT-11:00) Midway Island, Samoa" },
			new object[] { 2, "Hawaiian Standard Time", "Pacific/Honolulu", -600, "(GMT-10:00) Hawaii" },
			new object[] { 3, "Alaskan Standard Time", "America/Anchorage", -540, "(GMT-09:00) Alaska" },
			new object[] { 4, "Pacific Standard Time", "America/Los_Angeles", -480, "(GMT-08:00) Pacific Time (US & Canada); Tijuana" },
			new object[] { 10, "Mountain Standard Time", "America/Denver", -420, "(GMT-07:00) Mountain Time (US & Canada)" },
			new object[] { 13, "Mountain Standard Time (Mexico)", "America/Mazatlan", -420, "(GMT-07:00) Chihuahua, La Paz, Mazatlan" },
			new object[] { 15, "US Mountain Standard Time", "America/Phoenix", -420, "(GMT-07:00) Arizona" },
			new object[] { 20, "Central Standard Time", "America/Chicago", -360, "(GMT-06:00) Central Time (US & Canada)" },
			new object[] { 25, "Canada Central Standard Time", "America/Regina", -360, "(GMT-06:00) Saskatchewan" },
			new object[] { 30, "Central Standard Time (Mexico)", "America/Mexico_City", -360, "(GMT-06:00) Guadalajara, Mexico City, Monterrey" },
			new object[] { 33, "Central America Standard Time", "America/Guatemala", -360, "(GMT-06:00) Central America" },
			new object[] { 35, "Eastern Standard Time", "America/New_York", -300, "(GMT-05:00) Eastern Time (US & Canada)" },
			new object[] { 40, "US Eastern Standard Time", "America/Indiana/Indianapolis", -300, "(GMT-05:00) Indiana (East)" },
			new object[] { 45, "SA Pacific Standard Time", "America/Bogota", -300, "(GMT-05:00) Bogota, Lima, Quito" },
			new object[] { 50, "Atlantic Standard Time", "America/Halifax", -240, "(GMT-04:00) Atlantic Time (Canada)" },
			new object[] { 55, "SA Western Standard Time", "America/La_Paz", -240, "(GMT-04:00) Caracas, La Paz" },
			new object[] { 56, "Pacific SA Standard Time", "America/Santiago", -240, "(GMT-04:00) Santiago" },
			new object[] { 60, "Newfoundland Standard Time", "America/St_Johns", -210, "(GMT-03:30) Newfoundland" },
			new object[] { 65, "E. South America Standard Time", "America/Sao_Paulo", -180, "(GMT-03:00) Brasilia" },
			new object[] { 70, "SA Eastern Standard Time", "America/Cayenne", -180, "(GMT-03:00) Buenos Aires, Georgetown" },
			new object[] { 73, "Greenland Standard Time", "America/Godthab", -180, "(GMT-03:00) Greenland" },
			new object[] { 75, "Mid-Atlantic Standard Time", "Etc/GMT+2", -120, "(GMT-02:00) Mid-Atlantic" },
			new object[] { 80, "Azores Standard Time", "Atlantic/Azores", -60, "(GMT-01:00) Azores" },
			new object[] { 83, "Cape Verde Standard Time", "Atlantic/Cape_Verde", -60, "(GMT-01:00) Cape Verde Is." },
			new object[] { 85, "GMT Standard Time", "Europe/London", 0, "(GMT) Greenwich Mean Time : Dublin, Edinburgh, Lisbon, London" },
			new object[] { 90, "Greenwich Standard Time", "Atlantic/Reykjavik", 0, "(GMT) Casablanca, Monrovia" },
			new object[] { 95, "Central Europe Standard Time", "Europe/Budapest", 60, "(GMT+01:00) Belgrade, Bratislava, Budapest, Ljubljana, Prague" },
			new object[] { 100, "Central European Standard Time", "Europe/Warsaw", 60, "(GMT+01:00) Sarajevo, Skopje, Warsaw, Zagreb" },
			new object[] { 105, "Romance Standard Time", "Europe/Paris", 60, "(GMT+01:00) Brussels, Copenhagen, Madrid, Paris" },
			new object[] { 110, "W. Europe Standard Time", "Europe/Berlin", 60, "(GMT+01:00) Amsterdam, Berlin, Bern, Rome, Stockholm, Vienna" },
			new object[] { 113, "W. Central Africa Standard Time", "Africa/Lagos", 60, "(GMT+01:00) West Central Africa" },
			new object[] { 115, "E. Europe Standard Time", "Europe/Bucharest", 120, "(GMT+02:00) Bucharest" },
			new object[] { 120, "Egypt Standard Time", "Africa/Cairo", 120, "(GMT+02:00) Cairo" },
			new object[] { 125, "FLE Standard Time", "Europe/Helsinki", 120, "(GMT+02:00) Helsinki, Kyiv, Riga, Sofia, Tallinn, Vilnius" },
			new object[] { 130, "GTB Standard Time", "Europe/Athens", 120, "(GMT+02:00) Athens, Istanbul, Minsk" },
			new object[] { 135, "Israel Standard Time", "Asia/Jerusalem", 120, "(GMT+02:00) Jerusalem" },
			new object[] { 140, "South Africa Standard Time", "Africa/Johannesburg", 120, "(GMT+02:00) Harare, Pretoria" },
			new object[] { 145, "Russian Standard Time", "Europe/Moscow", 180, "(GMT+03:00) Moscow, St. Petersburg, Volgograd" },
			new object[] { 150, "Arab Standard Time", "Asia/Riyadh", 180, "(GMT+03:00) Kuwait, Riyadh" },
			new object[] { 155, "E. Africa Standard Time", "Africa/Nairobi", 180, "(GMT+03:00) Nairobi" },
			new object[] { 158, "Arabic Standard Time", "Asia/Baghdad", 180, "(GMT+03:00) Baghdad" },
			new object[] { 160, "Iran Standard Time", "Asia/Tehran", 210, "(GMT+03:30) Tehran" },
			new object[] { 165, "Arabian Standard Time", "Asia/Dubai", 240, "(GMT+04:00) Abu Dhabi, Muscat" },
			new object[] { 170, "Caucasus Standard Time", "Asia/Yerevan", 240, "(GMT+04:00) Baku, Tbilisi, Yerevan" },
			new object[] { 175, "Afghanistan Standard Time", "Asia/Kabul", 270, "(GMT+04:30) Kabul" },
			new object[] { 180, "Ekaterinburg Standard Time", "Asia/Yekaterinburg", 300, "(GMT+05:00) Ekaterinburg" },
			new object[] { 185, "West Asia Standard Time", "Asia/Tashkent", 300, "(GMT+05:00) Islamabad, Karachi, Tashkent" },
			new object[] { 190, "India Standard Time", "Asia/Kolkata", 330, "(GMT+05:30) Chennai, Kolkata, Mumbai, New Delhi" },
			new object[] { 193, "Nepal Standard Time", "Asia/Kathmandu", 345, "(GMT+05:45) Kathmandu" },
			new object[] { 195, "Central Asia Standard Time", "Asia/Almaty", 360, "(GMT+06:00) Astana, Dhaka" },
			new object[] { 200, "Sri Lanka Standard Time", "Asia/Colombo", 330, "(GMT+05:30) Sri Jayawardenepura" },
			new object[] { 201, "N. Central Asia Standard Time", "Asia/Novosibirsk", 420, "(GMT+07:00) Novosibirsk" },
			new object[] { 203, "Myanmar Standard Time", "Asia/Yangon", 390, "(GMT+06:30) Yangon (Rangoon)" },
			new object[] { 205, "SE Asia Standard Time", "Asia/Bangkok", 420, "(GMT+07:00) Bangkok, Hanoi, Jakarta" },
			new object[] { 207, "North Asia Standard Time", "Asia/Krasnoyarsk", 420, "(GMT+07:00) Krasnoyarsk" },
			new object[] { 210, "China Standard Time", "Asia/Shanghai", 480, "(GMT+08:00) Beijing, Chongqing, Hong Kong, Urumqi" },
			new object[] { 215, "Singapore Standard Time", "Asia/Singapore", 480, "(GMT+08:00) Kuala Lumpur, Singapore" },
			new object[] { 220, "Taipei Standard Time", "Asia/Taipei", 480, "(GMT+08:00) Taipei" },
			new object[] { 225, "W. Australia Standard Time", "Australia/Perth", 480, "(GMT+08:00) Perth" },
			new object[] { 227, "North Asia East Standard Time", "Asia/Irkutsk", 480, "(GMT+08:00) Irkutsk, Ulaan Bataar" },
			new object[] { 230, "Korea Standard Time", "Asia/Seoul", 540, "(GMT+09:00) Seoul" },
			new object[] { 235, "Tokyo Standard Time", "Asia/Tokyo", 540, "(GMT+09:00) Osaka, Sapporo, Tokyo" },
			new object[] { 240, "Yakutsk Standard Time", "Asia/Yakutsk", 540, "(GMT+09:00) Yakutsk" },
			new object[] { 245, "AUS Central Standard Time", "Australia/Darwin", 570, "(GMT+09:30) Darwin" },
			new object[] { 250, "Cen. Australia Standard Time", "Australia/Adelaide", 570, "(GMT+09:30) Adelaide" },
			new object[] { 255, "AUS Eastern Standard Time", "Australia/Sydney", 600, "(GMT+10:00) Canberra, Melbourne, Sydney" },
			new object[] { 260, "E. Australia Standard Time", "Australia/Brisbane", 600, "(GMT+10:00) Brisbane" },
			new object[] { 265, "Tasmania Standard Time", "Australia/Hobart", 600, "(GMT+10:00) Hobart" },
			new object[] { 270, "Vladivostok Standard Time", "Asia/Vladivostok", 600, "(GMT+10:00) Vladivostok" },
			new object[] { 275, "West Pacific Standard Time", "Pacific/Port_Moresby", 600, "(GMT+10:00) Guam, Port Moresby" },
			new object[] { 280, "Central Pacific Standard Time", "Pacific/Guadalcanal", 660, "(GMT+11:00) Magadan, Solomon Is., New Caledonia" },
			new object[] { 285, "Fiji Standard Time", "Pacific/Fiji", 720, "(GMT+12:00) Fiji, Kamchatka, Marshall Is." },
			new object[] { 290, "New Zealand Standard Time", "Pacific/Auckland", 720, "(GMT+12:00) Auckland, Wellington" },
			new object[] { 300, "Tonga Standard Time", "Pacific/Tongatapu", 780, "(GMT+13:00) Nuku'alofa" },
		};

		/// <summary>
		/// Cache of the wrapped zones; it stays null until the first ImportDefaults call and is
		/// then kept for the life of the process.
		/// </summary>
		private static TimeZoneInfo[] defaults;

		/// <summary>
		/// Every known zone, ordered by index.
		/// </summary>
		public static TimeZoneInfo[] ImportDefaults()
		{
			// The list is built lazily, so FindZone's system lookups run once for all rows. The
			// casts rely on each row holding boxed ints in columns 0 and 3 and strings elsewhere.
			// A row with other types throws InvalidCastException on the first call.
			if (defaults == null)
				defaults = Zones.Select(z => new TimeZoneInfo((int)z[0], (string)z[4], FindZone((string)z[2], (string)z[1], (int)z[3], (string)z[4]))).ToArray();
			// Array.Clone is shallow. Callers may reorder or replace entries without touching the
			// cache, but the wrapper objects themselves are shared.
			return (TimeZoneInfo[])defaults.Clone();
		}

		/// <summary>
		/// The zone with the given index. For an unknown index this is the machine's own zone when
		/// validateCurrentSystemTimeZone is set, and GMT otherwise.
		/// </summary>
		public static TimeZoneInfo GetValidTimeZone(int index, bool validateCurrentSystemTimeZone)
		{
			// Each call clones the whole list and scans it linearly. Indices in Zones are
			// distinct, so at most one row matches.
			TimeZoneInfo found = ImportDefaults().FirstOrDefault(z => z.Index == index);
			// A listed index returns its zone whatever validateCurrentSystemTimeZone says; the
			// flag matters only for unknown indices.
			if (found != null)
				return found;
			// First cannot throw here because DefaultIndex 85 is a row of Zones. For example,
			// index 999 with the flag false gives the "(GMT) Greenwich Mean Time" zone. With the
			// flag true it gives the machine zone, whose Index may be -1.
			return validateCurrentSystemTimeZone ? GetSystemTimeZone() : ImportDefaults().First(z => z.Index == DefaultIndex);
		}

		/// <summary>
		/// The machine's local zone, with the index of the listed zone that matches it.
		/// </summary>
		public static TimeZoneInfo GetSystemTimeZone()
		{
			// Local.Id is a Windows id on Windows and an IANA id elsewhere, which is why the next
			// line compares it against both id columns.
			System.TimeZoneInfo local = System.TimeZoneInfo.Local;
			int i = Array.FindIndex(Zones, z => (string)z[1] == local.Id || (string)z[2] == local.Id);
			// If no id matches, the first row with the same base offset is taken. For example, an
			// unlisted local zone at +01:00 (60 minutes) gets index 95, the first row with 60.
			// Zones that differ only in daylight saving rules cannot be told apart this way.
			if (i < 0)
				i = Array.FindIndex(Zones, z => (int)z[3] == (int)local.BaseUtcOffset.TotalMinutes);
			// The returned object keeps the framework's local zone and its display name, not the
			// table's, so ToString shows the system's wording. Index is -1 when neither match
			// succeeds.
			return new TimeZoneInfo(i < 0 ? -1 : (int)Zones[i][0], local.DisplayName, local);
		}

		/// <summary>
		/// The zone the server runs in.
		/// </summary>
		public static TimeZoneInfo GetCurrentTimeZone()
		{
			// Each call builds a new wrapper from the current local zone. Nothing is cached here,
			// unlike ImportDefaults.
			return GetSystemTimeZone();
		}

		/// <summary>
		/// Resolves one row to a framework zone, preferring the system's own data so that daylight
		/// saving rules apply.
		/// </summary>
		private static System.TimeZoneInfo FindZone(string ianaId, string windowsId, int baseOffsetMinutes, string displayName)
		{
			// The IANA id is tried first and the Windows id second. Whichever form the platform
			// recognises, the row then resolves from system data.
			foreach (string id in new[] { ianaId, windowsId })
			{
				// Only the not-found and invalid-data exceptions are caught. Any other exception
				// from the lookup escapes FindZone and ImportDefaults, and the cache stays null.
				try
				{
					// The first id that resolves ends the search, so the Windows id is never tried
					// when the IANA id succeeds.
					return System.TimeZoneInfo.FindSystemTimeZoneById(id);
				}
				catch (TimeZoneNotFoundException) { }
				catch (InvalidTimeZoneException) { }
			}
			// The custom zone has no adjustment rules, so its offset is the base offset all year.
			// For example, an unresolved "Pacific Standard Time" row stays at -08:00 in summer.
			// Its id is the Windows id, and its display and standard names come from the table.
			return System.TimeZoneInfo.CreateCustomTimeZone(windowsId, TimeSpan.FromMinutes(baseOffsetMinutes), displayName, windowsId);
		}
	}
}
