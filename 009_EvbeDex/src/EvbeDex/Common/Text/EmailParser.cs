using System.Text.RegularExpressions;

namespace EvbeDex.Common.Text
{
	public static class EmailParser
	{
		private static readonly Regex EmailRegex = new Regex(@"^[A-Za-z0-9!#$%&'*+/=?^_`{|}~-]+(\.[A-Za-z0-9!#$%&'*+/=?^_`{|}~-]+)*@([A-Za-z0-9]([A-Za-z0-9-]*[A-Za-z0-9])?\.)+[A-Za-z0-9]([A-Za-z0-9-]*[A-Za-z0-9])?$", RegexOptions.Compiled | RegexOptions.CultureInvariant);

		/// <summary>
		/// True when the text is one e-mail address (local-part@domain.tld).
		/// </summary>
		public static bool IsValidEmail(string email)
		{
			return email != null && EmailRegex.IsMatch(email.Trim());
		}
	}
}
