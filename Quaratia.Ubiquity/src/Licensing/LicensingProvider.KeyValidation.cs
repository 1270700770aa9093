using System;
using System.IO;
using System.Security.Cryptography;

namespace Quaratia.Ubiquity.Licensing
{
	public partial class LicensingProvider
	{
		private const int _EXPIRY_LENGTH = 8;

		/// <summary>
		/// A key is the Base64 text of the expiry date's ticks (8 bytes, GetBytes order) followed
		/// by an RSA signature, made with the private half of PublicKeyXml, over the licensee hash
		/// and those 8 bytes. The pair is valid when one key's signature verifies and its expiry
		/// date has not passed; expireDate is that key's date, or DateTime.MinValue when no key
		/// verifies.
		/// </summary>
		public static bool IsValidKeyNamePair(string licensee, string[] licKeys, out DateTime expireDate)
		{
			expireDate = DateTime.MinValue;
			byte[] licenseeHash = ComputeLicenseeHash(licensee);

			RSACryptoServiceProvider rsa = new RSACryptoServiceProvider();
			rsa.FromXmlString(PublicKeyXml);

			foreach (string licKey in licKeys)
			{
				byte[] keyBytes;
				try
				{
					MemoryStream decoded = new MemoryStream();
					DecodeBase64ToBinary(licKey).CopyTo(decoded);
					keyBytes = decoded.ToArray();
				}
				catch (FormatException)
				{
					continue;
				}
				if (keyBytes.Length <= _EXPIRY_LENGTH)
					continue;

				byte[] expiry = new byte[_EXPIRY_LENGTH];
				byte[] signature = new byte[keyBytes.Length - _EXPIRY_LENGTH];
				Array.Copy(keyBytes, 0, expiry, 0, _EXPIRY_LENGTH);
				Array.Copy(keyBytes, _EXPIRY_LENGTH, signature, 0, signature.Length);

				byte[] signedData = new byte[licenseeHash.Length + _EXPIRY_LENGTH];
				licenseeHash.CopyTo(signedData, 0);
				expiry.CopyTo(signedData, licenseeHash.Length);

				bool verified;
				try
				{
					verified = rsa.VerifyData(signedData, new MD5CryptoServiceProvider(), signature);
				}
				catch (CryptographicException)
				{
					verified = false;
				}
				if (!verified)
					continue;

				long ticks = GetInt64(expiry);
				if (ticks < DateTime.MinValue.Ticks || ticks > DateTime.MaxValue.Ticks)
					continue;
				expireDate = new DateTime(ticks);
				if (expireDate >= DateTime.Now)
					return true;
			}

			return false;
		}
	}
}
