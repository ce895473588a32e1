using System.Globalization;
using System.Linq;
using System.Text;
using System.Web;

// Declared in System so that every caller that imports System sees them.
namespace System
{
	/// <summary>
	/// String helpers. The *Invariant methods compare with the invariant culture, ignoring case.
	/// </summary>
	public static class StringExtensions
	{
		public static bool HasValue(this string s)
		{
			return !string.IsNullOrEmpty(s);
		}

		public static bool IsNullOrEmpty(this string s)
		{
			return string.IsNullOrEmpty(s);
		}

		public static bool HasValueTrimmed(this string s)
		{
			return s != null && s.Trim().Length > 0;
		}

		public static bool EqualsInvariant(this string s, string value)
		{
			return string.Equals(s, value, StringComparison.InvariantCultureIgnoreCase);
		}

		public static bool StartsWithInvariant(this string s, string value)
		{
			return s.StartsWith(value, StringComparison.InvariantCultureIgnoreCase);
		}

		public static bool EndsWithInvariant(this string s, string value)
		{
			return s.EndsWith(value, StringComparison.InvariantCultureIgnoreCase);
		}

		public static bool ContainsInvariant(this string s, string value)
		{
			return s.IndexOf(value, StringComparison.InvariantCultureIgnoreCase) != -1;
		}

		/// <summary>
		/// As ContainsInvariant, but false when either string is null.
		/// </summary>
		public static bool ContainsInvariantSafe(this string s, string value)
		{
			return s != null && value != null && s.ContainsInvariant(value);
		}

		public static int IndexOfInvariant(this string s, string value)
		{
			return s.IndexOf(value, StringComparison.InvariantCultureIgnoreCase);
		}

		public static string ReplaceInvariant(this string s, string oldValue, string newValue)
		{
			if (string.IsNullOrEmpty(s) || string.IsNullOrEmpty(oldValue))
				return s;
			StringBuilder sb = new StringBuilder();
			int start = 0, found;
			while ((found = s.IndexOf(oldValue, start, StringComparison.InvariantCultureIgnoreCase)) != -1)
			{
				sb.Append(s, start, found - start).Append(newValue);
				start = found + oldValue.Length;
			}
			return sb.Append(s, start, s.Length - start).ToString();
		}

		/// <summary>
		/// Splits at the separators and trims each part; a null string gives no parts.
		/// </summary>
		public static string[] SplitAndTrim(this string s, params char[] separators)
		{
			return s.SplitAndTrim(StringSplitOptions.None, separators);
		}

		public static string[] SplitAndTrim(this string s, StringSplitOptions options, params char[] separators)
		{
			if (s == null)
				return new string[0];
			var parts = s.Split(separators).Select(p => p.Trim());
			if (options == StringSplitOptions.RemoveEmptyEntries)
				parts = parts.Where(p => p.Length > 0);
			return parts.ToArray();
		}
	}

	public static class NumberExtensions
	{
		public static string ToInvariantString(this int value)
		{
			return value.ToString(CultureInfo.InvariantCulture);
		}
	}

	public static class DateTimeExtensions
	{
		public static string ToShortDateAndTimeString(this DateTime dt)
		{
			return dt.ToShortDateString() + " " + dt.ToShortTimeString();
		}

		/// <summary>
		/// The date with an abbreviated month, e.g. "Mar 5, 2024".
		/// </summary>
		public static string ToMediumString(this DateTime dt)
		{
			return dt.ToString("MMM d, yyyy", CultureInfo.CurrentCulture);
		}

		public static int Quarter(this DateTime dt)
		{
			return (dt.Month - 1) / 3 + 1;
		}

		/// <summary>
		/// The first day of the month, at midnight.
		/// </summary>
		public static DateTime YearAndMonth(this DateTime dt)
		{
			return new DateTime(dt.Year, dt.Month, 1, 0, 0, 0, dt.Kind);
		}

		/// <summary>
		/// The first day of the quarter, at midnight.
		/// </summary>
		public static DateTime BackToQuarterStart(this DateTime dt)
		{
			return new DateTime(dt.Year, (dt.Quarter() - 1) * 3 + 1, 1, 0, 0, 0, dt.Kind);
		}

		/// <summary>
		/// The latest day on or before this one that falls on the given weekday; the time is kept.
		/// </summary>
		public static DateTime BackToWeekday(this DateTime dt, DayOfWeek day)
		{
			return dt.AddDays(-(((int)dt.DayOfWeek - (int)day + 7) % 7));
		}

		/// <summary>
		/// Formats a duration as [d.]h:mm[:ss]; without hours the minutes are counted in total.
		/// </summary>
		public static string ToDurationString(this TimeSpan ts, bool showHours, bool showDays, bool showSeconds)
		{
			string s;
			if (!showHours)
				s = ((int)ts.TotalMinutes).ToString(CultureInfo.InvariantCulture);
			else if (showDays && ts.Days > 0)
				s = string.Format(CultureInfo.InvariantCulture, "{0}.{1}:{2:00}", ts.Days, ts.Hours, ts.Minutes);
			else
				s = string.Format(CultureInfo.InvariantCulture, "{0}:{1:00}", (int)ts.TotalHours, ts.Minutes);
			if (showSeconds)
				s += string.Format(CultureInfo.InvariantCulture, ":{0:00}", ts.Seconds);
			return s;
		}
	}

	public static class HttpRequestExtensions
	{
		/// <summary>
		/// The query string value as an integer, or null when it is missing or not a number.
		/// </summary>
		public static int? QueryInt(this HttpRequest request, string name)
		{
			int value;
			return int.TryParse(request.QueryString[name], NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : (int?)null;
		}

		public static int QueryInt(this HttpRequest request, string name, int defaultValue)
		{
			return request.QueryInt(name) ?? defaultValue;
		}

		/// <summary>
		/// The query string value as a boolean ("true"/"false", "1"/"0"), or null when it is missing
		/// or not one of these.
		/// </summary>
		public static bool? QueryBool(this HttpRequest request, string name)
		{
			string s = request.QueryString[name];
			bool value;
			if (s == "1") return true;
			if (s == "0") return false;
			return bool.TryParse(s, out value) ? value : (bool?)null;
		}
	}
}
