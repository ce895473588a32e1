namespace EnterpriseDT.Net.Ftp.Pro
{
	/// <summary>
	/// Summary description for ProFTPValidateEventArgs.
	/// </summary>
	public class ProFTPValidateEventArgs
	{
		/// <summary>
		/// Gets/Sets whether the connection should set it value
		/// to IsValid.
		/// </summary>
		public bool IsValid
		{
			get
			{
				return isValid;
			}
			set
			{
				isValid = value;
			}
		}
		/// <summary>
		/// Defaults to false, so a certificate is rejected unless a handler sets IsValid to true.
		/// </summary>
		private bool isValid = false;
	}
}
