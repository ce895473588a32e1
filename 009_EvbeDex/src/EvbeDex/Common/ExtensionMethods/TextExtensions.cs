using System.Collections.Generic;
using EvbeDex.Common;
using EvbeDex.Common.Utilities.Text;

namespace System
{
	/// <summary>
	/// Text helpers the web pages call as extensions: e-mail checks, joining lines, resource lookup
	/// </summary>
	public static class TextExtensions
	{
		public static bool VerifyEmail(this string emails) { return Parser.VerifyEmail(emails); }
		public static bool VerifyEmailNoExceptions(this string emails) { return Parser.VerifyEmailNoExceptions(emails); }
		public static string Join(this IEnumerable<string> values, string separator) { return string.Join(separator, values); }
		public static string GetGlobalResourceStringNoReplaceIfNotPresent(this string id) { return ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent(id); }
	}
}
