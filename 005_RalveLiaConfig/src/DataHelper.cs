using System;
using System.Globalization;

namespace RalveLia.Config {
	/// <summary>
	/// Reads loosely typed values (data row cells, XML attributes, remoting strings), giving the
	/// default when the value is missing, DBNull or does not parse.
	/// </summary>
	public static class DataHelper {
		public static int SafeInt(object value) {
			return SafeInt(value, 0);
		}

		public static int SafeInt(object value, int defaultValue) {
			int result;
			return int.TryParse(SafeString(value), NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
		}

		public static long SafeLong(object value, long defaultValue) {
			long result;
			return long.TryParse(SafeString(value), NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
		}

		public static bool SafeBool(object value, bool defaultValue) {
			bool result;
			return bool.TryParse(SafeString(value), out result) ? result : defaultValue;
		}

		public static string SafeString(object value) {
			return SafeString(value, "");
		}

		public static string SafeString(object value, string defaultValue) {
			return value==null || value==DBNull.Value ? defaultValue : Convert.ToString(value, CultureInfo.InvariantCulture);
		}
	}
}
