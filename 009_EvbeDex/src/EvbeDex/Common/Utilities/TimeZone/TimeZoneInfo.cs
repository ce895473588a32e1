using System;

namespace EvbeDex.Common.Utilities.TimeZone
{
	/// <summary>
	/// A time zone known by its Windows time zone index, the number stored in the settings.
	/// </summary>
	[Serializable]
	public class TimeZoneInfo
	{
		private readonly System.TimeZoneInfo zone;

		internal TimeZoneInfo(int index, string displayName, System.TimeZoneInfo zone)
		{
			Index = index;
			DisplayName = displayName;
			this.zone = zone;
		}

		/// <summary>
		/// The Windows time zone index.
		/// </summary>
		public int Index { get; private set; }

		public string DisplayName { get; private set; }

		/// <summary>
		/// The zone's offset from UTC now, in minutes.
		/// </summary>
		public int CurrentMinuteOffset
		{
			get { return (int)zone.GetUtcOffset(DateTime.UtcNow).TotalMinutes; }
		}

		public DateTime ConvertFromUtc(DateTime utc)
		{
			return ConvertFromUtc(utc, true);
		}

		/// <summary>
		/// Converts a UTC time to this zone; without daylight saving only the base offset is applied.
		/// </summary>
		public DateTime ConvertFromUtc(DateTime utc, bool adjustForDaylightSaving)
		{
			utc = DateTime.SpecifyKind(utc, DateTimeKind.Unspecified);
			if (!adjustForDaylightSaving)
				return SafeAdd(utc, zone.BaseUtcOffset);
			return SafeAdd(utc, zone.GetUtcOffset(DateTime.SpecifyKind(utc, DateTimeKind.Utc)));
		}

		/// <summary>
		/// Converts a time in this zone to UTC. A time skipped by a daylight saving change is taken
		/// with the base offset.
		/// </summary>
		public DateTime ConvertToUtc(DateTime local)
		{
			local = DateTime.SpecifyKind(local, DateTimeKind.Unspecified);
			TimeSpan offset = zone.IsInvalidTime(local) ? zone.BaseUtcOffset : zone.GetUtcOffset(local);
			return DateTime.SpecifyKind(SafeAdd(local, -offset), DateTimeKind.Utc);
		}

		public override string ToString()
		{
			return DisplayName;
		}

		private static DateTime SafeAdd(DateTime dt, TimeSpan offset)
		{
			if (offset > TimeSpan.Zero && dt > DateTime.MaxValue - offset) return DateTime.MaxValue;
			if (offset < TimeSpan.Zero && dt < DateTime.MinValue - offset) return DateTime.MinValue;
			return dt + offset;
		}
	}
}
