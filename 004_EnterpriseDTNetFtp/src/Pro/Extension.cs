namespace EnterpriseDT.Net.Ftp.Pro
{
	/// <summary>
	/// Represents an X509 extension
	/// </summary>
	public class Extension
	{
		internal Extension(EnterpriseDT.Mentalis.Security.Certificates.Extension extension)
		{
			this.extension = extension;
		}

		/// <summary>
		/// Gets the object identifier (OID)
		/// </summary>
		public string OID
		{
			get
			{
				return extension.ObjectID;
			}
		}

		/// <summary>
		/// Checks whether the extension should be treated as critical
		/// </summary>
		public bool IsCritical
		{
			get
			{
				return extension.Critical;
			}
		}

		/// <summary>
		/// Gets the raw value of the extension as a binary DER encoded object
		/// </summary>
		public byte[] Value
		{
			get
			{
				// The array comes straight from the wrapped extension, so changes made to it by a
				// caller may be seen by later reads.
				return extension.EncodedValue;
			}
		}

		/// <summary>
		/// Every property reads through to this wrapped object on each access rather than caching
		/// values.
		/// </summary>
		private EnterpriseDT.Mentalis.Security.Certificates.Extension extension;
	}
}//end namespace
