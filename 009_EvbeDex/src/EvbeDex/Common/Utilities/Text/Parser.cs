using System;
using EvbeDex.Common.Text;

namespace EvbeDex.Common.Utilities.Text
{
	public static class Parser
	{
		/// <summary>
		/// True when the text is a list of valid e-mail addresses separated by ',' or ';'.
		/// </summary>
		public static bool VerifyEmail(string emails)
		{
			string[] parts = emails.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
			if (parts.Length == 0)
				return false;
			foreach (string part in parts)
				if (!EmailParser.IsValidEmail(part))
					return false;
			return true;
		}

		/// <summary>
		/// As VerifyEmail, but false instead of an exception for a null text.
		/// </summary>
		public static bool VerifyEmailNoExceptions(string emails)
		{
			try
			{
				return emails != null && VerifyEmail(emails);
			}
			catch
			{
				return false;
			}
		}
	}

	/// <summary>
	/// How a text is matched against a pattern.
	/// </summary>
	public enum TextMatchOptions
	{
		ExactMatch,
		StartsWithMatch,
		EndsWithMatch,
		ContainsMatch
	}
}
