using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Text;
using System.Web;

namespace EvbeDex.Licensing
{
	/// <summary>
	/// The fields of a licence (name=value, names without regard to case) and their encrypted
	/// form, the activation string: the fields as a query string, encrypted and base64-encoded.
	/// </summary>
	public class ActivationKey
	{
		private byte[] Key = {0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 } ;
		private byte[] IV = {0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 } ;
		private Dictionary<string, string> fields = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		/// <summary>
		/// Reads the fields from an activation string; an empty string gives a key with no fields.
		/// A string that does not decrypt throws.
		/// </summary>
		public ActivationKey(string encryptedString)
		{
			if (String.IsNullOrEmpty(encryptedString))
				return;
			NameValueCollection values = HttpUtility.ParseQueryString(NewEncryptor().DecodeFromBase64(encryptedString));
			foreach (string name in values.AllKeys)
				if (name != null)
					fields[name] = values[name];
		}

		/// <summary>
		/// A field's value, or an empty string for a field the key does not hold.
		/// </summary>
		public string this[string fieldName]
		{
			get
			{
				string value;
				return fields.TryGetValue(fieldName, out value) ? value : "";
			}
			set
			{
				fields[fieldName] = value;
			}
		}

		public string ToEncryptedString()
		{
			StringBuilder plain = new StringBuilder();
			foreach (KeyValuePair<string, string> field in fields)
				plain.Append(HttpUtility.UrlEncode(field.Key)).Append('=').Append(HttpUtility.UrlEncode(field.Value)).Append('&');
			return NewEncryptor().EncodeToBase64(plain.ToString());
		}

		private EvbeDex.Common.CryptographyHelper NewEncryptor()
		{
			EvbeDex.Common.CryptographyHelper encryptor = new EvbeDex.Common.CryptographyHelper(0);
			encryptor.SetKey(this.Key, this.IV);
			return encryptor;
		}
	}
}
