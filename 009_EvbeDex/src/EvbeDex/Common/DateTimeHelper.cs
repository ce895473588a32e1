using System;
using System.Globalization;

namespace EvbeDex.Common
{
	/// <summary>
	/// Writes dates into query text and reads them back; FromString is the inverse of ToString.
	/// </summary>
	public static class DateTimeHelper
	{
		public const string Format = "yyyy-MM-dd HH:mm:ss";

		public static string ToString(DateTime dt)
		{
			return dt.ToString(Format, CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Reads a date written by ToString; other invariant date forms are read as well.
		/// </summary>
		public static DateTime FromString(string s)
		{
			DateTime dt;
			if (DateTime.TryParseExact(s, Format, CultureInfo.InvariantCulture, DateTimeStyles.None, out dt))
				return dt;
			return DateTime.Parse(s, CultureInfo.InvariantCulture);
		}
	}
}
