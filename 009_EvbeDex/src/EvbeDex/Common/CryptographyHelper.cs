using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace EvbeDex.Common
{
	/// <summary>
	/// Encrypts text to Base64 and back with a symmetric key that the caller sets.
	/// Algorithm 0 is RC2 (64-bit blocks, 8-byte IV).
	/// </summary>
	public class CryptographyHelper
	{
		private readonly SymmetricAlgorithm algorithm;
		private byte[] key;
		private byte[] iv;

		public CryptographyHelper(int algorithmId)
		{
			if (algorithmId != 0)
				throw new ArgumentOutOfRangeException("algorithmId");
			algorithm = new RC2CryptoServiceProvider();
			algorithm.Mode = CipherMode.CBC;
			algorithm.Padding = PaddingMode.PKCS7;
		}

		public void SetKey(byte[] key, byte[] iv)
		{
			this.key = key;
			this.iv = iv;
		}

		/// <summary>
		/// Derives the key and IV from a pass phrase.
		/// </summary>
		public void SetKey(string passPhrase)
		{
			using (MD5 md5 = MD5.Create())
			{
				byte[] hash = md5.ComputeHash(Encoding.UTF8.GetBytes(passPhrase));
				byte[] ivHash = md5.ComputeHash(hash);
				byte[] ivBytes = new byte[8];
				Array.Copy(ivHash, ivBytes, 8);
				SetKey(hash, ivBytes);
			}
		}

		/// <summary>
		/// Takes the key and IV from a seeded generator, so the same seed gives the same key.
		/// </summary>
		public void SetKey(Random random)
		{
			byte[] k = new byte[16], v = new byte[8];
			random.NextBytes(k);
			random.NextBytes(v);
			SetKey(k, v);
		}

		public string EncodeToBase64(string text)
		{
			return Convert.ToBase64String(Transform(algorithm.CreateEncryptor(key, iv), Encoding.UTF8.GetBytes(text)));
		}

		public string DecodeFromBase64(string base64)
		{
			return Encoding.UTF8.GetString(Transform(algorithm.CreateDecryptor(key, iv), Convert.FromBase64String(base64)));
		}

		public static string DecodeFromBase64(int algorithmId, string passPhrase, string base64)
		{
			CryptographyHelper helper = new CryptographyHelper(algorithmId);
			helper.SetKey(passPhrase);
			return helper.DecodeFromBase64(base64);
		}

		private static byte[] Transform(ICryptoTransform transform, byte[] data)
		{
			using (transform)
			using (MemoryStream ms = new MemoryStream())
			{
				using (CryptoStream cs = new CryptoStream(ms, transform, CryptoStreamMode.Write))
					cs.Write(data, 0, data.Length);
				return ms.ToArray();
			}
		}
	}
}
