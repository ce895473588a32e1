// Stand-ins for the certificate types of the Mentalis security code inside the EnterpriseDT.Net.Ftp
// core, which is not shipped as source.
namespace EnterpriseDT.Mentalis.Security.Certificates
{
	/// <summary>One part of a distinguished name: an attribute type OID and its value.</summary>
	public class NameAttribute
	{
		private string objectID;
		private string value;

		public NameAttribute(string objectID, string value)
		{
			this.objectID = objectID;
			this.value = value;
		}

		public string ObjectID
		{
			get { return objectID; }
		}

		public string Value
		{
			get { return value; }
		}
	}

	public class DistinguishedName
	{
		private NameAttribute[] parts;

		public DistinguishedName(NameAttribute[] parts)
		{
			this.parts = parts;
		}

		public int Count
		{
			get { return parts.Length; }
		}

		public NameAttribute this[int index]
		{
			get { return parts[index]; }
		}
	}

	public class Extension
	{
		private string objectID;
		private bool critical;
		private byte[] encodedValue;

		public Extension(string objectID, bool critical, byte[] encodedValue)
		{
			this.objectID = objectID;
			this.critical = critical;
			this.encodedValue = encodedValue;
		}

		public string ObjectID
		{
			get { return objectID; }
		}

		public bool Critical
		{
			get { return critical; }
		}

		public byte[] EncodedValue
		{
			get { return encodedValue; }
		}
	}
}
