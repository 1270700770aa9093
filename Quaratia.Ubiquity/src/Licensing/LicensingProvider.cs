/*
 * Keeps licensing data under a machine-wide registry key, SOFTWARE\Quaratia\Ubiquity20 in
 * HKEY_LOCAL_MACHINE, which every registry accessor here reopens through UbiquityRegistryKey. The
 * static constructor records the first-use time once, and SetLicense writes the licensee and one
 * license key. IsLicensedVersion reads those back, swaps missing values for empty strings and
 * passes them to IsValidKeyNamePair. Helpers hash a lowercased licensee with MD5, convert a long
 * to and from eight little-endian bytes, and move streams to and from Base64 through the shared
 * _Buffer.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using Microsoft.Win32;

namespace Quaratia.Ubiquity.Licensing
{
	/// <summary>
	/// LicensingProvider provides methods for licensing.
	/// </summary>
	public partial class LicensingProvider
	{
		private const int BUFFER_SIZE = 4096;
		/// <summary>
		/// Scratch space used by both Base64 methods, which fill it from the crypto stream and copy
		/// it out on each pass.
		/// </summary>
		private static byte[] _Buffer = new byte[BUFFER_SIZE];

		/// <summary>
		/// Runs before any member is used, so FirstUse always finds a value to parse; an existing
		/// value is kept, so the earliest recorded time persists.
		/// </summary>
		static LicensingProvider()
		{
			RegistryKey key = UbiquityRegistryKey;

			if (key.GetValue("FirstUse") == null)
				key.SetValue("FirstUse", DateTime.Now.Ticks.ToString());
		}

		public static string PublicKeyXml
		{
			get
			{
				return
					"<RSAKeyValue>" +
					"<Modulus>zanh/aoVTMSjLWNb5R4MeudLyrdTTbK1+DZYYRm2hYy2Ef1DV2b+zK4/SnqtlNfx</Modulus>" +
					"<Exponent>AQAB</Exponent>" +
					"</RSAKeyValue>";
			}
		}

		public static DateTime BuildDate
		{
			get	{ return new DateTime(2002, 12, 20	); }
		}

		public static byte[] ComputeLicenseeHash(string licensee)
		{
			MemoryStream	ms	= new MemoryStream();

			StreamWriter	sw	= new StreamWriter(ms);
			// Lowercasing makes names that differ only in case hash alike; the writer encodes the
			// text as UTF-8.
			sw.Write(licensee.ToLower());
			sw.Flush();

			// Without rewinding, the hash would read from the end of the stream and see no data.
			ms.Seek(0, SeekOrigin.Begin);

			MD5CryptoServiceProvider provider = new MD5CryptoServiceProvider();
			return provider.ComputeHash(ms);
		}

		public static DateTime FirstUse
		{
			get
			{
				RegistryKey	key	=	UbiquityRegistryKey;
				return new DateTime(long.Parse((string)key.GetValue("FirstUse")));
			}
		}

		public static RegistryKey UbiquityRegistryKey
		{
			get
			{
				// CreateSubKey opens each level or creates it if absent, so writing under
				// HKEY_LOCAL_MACHINE needs rights to it.
				RegistryKey	root	=	Registry.LocalMachine.CreateSubKey("SOFTWARE");
				RegistryKey quaratia = root.CreateSubKey("Quaratia");
				RegistryKey key1	=	quaratia.CreateSubKey("Ubiquity20");
				return key1;
			}
		}

		public static byte[] GetBytes(long val)
		{
			// Byte i holds bits 8i to 8i+7, least significant first; for example 0x0102 becomes
			// {0x02, 0x01, 0, 0, 0, 0, 0, 0}.
			byte[] ret = new byte[8];

			for (int i = 0; i < 8; ++i)
				ret[i] = GetByte(val, i);

			return ret;
		}

		public static long GetInt64(byte[] val)
		{
			long result = 0;
			 
			// Works from the last byte down and shifts after each byte except byte 0, so
			// GetInt64(GetBytes(v)) returns v; the array needs at least eight elements.
			for (int i = 7; i >= 0; --i)
			{
				result |= val[i];
				if (i != 0)
					result <<= 8;
			}

			return result;
		}

		private static byte GetByte(long val, int byteNumber)
		{
			int shift = byteNumber * 8;
			return (byte) ((val & (0xFFL << shift)) >> shift);
		}

		public static string LicensedTo
		{
			get
			{
				RegistryKey	key	=	UbiquityRegistryKey;
				if (key.GetValue("Licensee") != null)
					return (string)key.GetValue("Licensee");
				else
					return "";
			}
		}

		public static DateTime LicenseExpiration
		{
			get { return DateTime.Now; }
		}

		public static bool IsLicensedVersion(out DateTime expireDate)
		{
			RegistryKey	key	=	UbiquityRegistryKey;

			// Only Lic1 is read, the same single value SetLicense stores.
			string[] licKeys = new string[] { (string)key.GetValue("Lic1") };

			//
			//	If the string doesn't exist then just pass "" at it because it doesn't accept null strings
			//
			for (int i=0; i<licKeys.Length; ++i)
				licKeys[i]	=	licKeys[i]==null ? "" : licKeys[i];

			string licensee = (string)key.GetValue("Licensee");
			licensee		=	(licensee==null) ? "" : licensee;

			return IsValidKeyNamePair(licensee, licKeys, out expireDate);
		}

		public static void SetLicense(string licensee, string[] licKeys)
		{
			RegistryKey	key = UbiquityRegistryKey;

			key.SetValue("Licensee", licensee);
			// Only the first element is stored, and an empty array throws here.
			key.SetValue("Lic1", licKeys[0]);
		}

		public static string EncodeBinaryToBase64(System.IO.Stream data)
		{
			MemoryStream			transformed	=	new MemoryStream();
			data.Seek(0, SeekOrigin.Begin);
			// Encodes from the start of data whatever its current position; the loop ends when
			// Read returns 0.
			CryptoStream			encoder		=	new CryptoStream(data, new ToBase64Transform(), System.Security.Cryptography.CryptoStreamMode.Read);
			int bytesRead;

			do
			{
				bytesRead = encoder.Read(_Buffer, 0, BUFFER_SIZE);
				transformed.Write(_Buffer, 0, bytesRead);
			} while (bytesRead > 0);
			transformed.Flush();
			transformed.Seek(0, SeekOrigin.Begin);

			StreamReader			reader		=	new StreamReader(transformed);
			string					result		=	reader.ReadToEnd();

			return result;
		}

		public static System.IO.Stream DecodeBase64ToBinary(string data)
		{
			MemoryStream			str				=	new MemoryStream();
			MemoryStream			transformed		=	new MemoryStream();
			StreamWriter			writer			=	new StreamWriter(str);
			writer.Write(data);
			writer.Flush();
			str.Seek(0, SeekOrigin.Begin);

			// The string is first written out as UTF-8 bytes; the returned stream is rewound to 0
			// for the caller to read.
			CryptoStream			decoder			=	new CryptoStream(str, new FromBase64Transform(), System.Security.Cryptography.CryptoStreamMode.Read);

			int bytesRead;
			do
			{
				bytesRead = decoder.Read(_Buffer, 0, BUFFER_SIZE);
				transformed.Write(_Buffer, 0, bytesRead);
			} while (bytesRead > 0);
			transformed.Flush();
			transformed.Seek(0, SeekOrigin.Begin);

			return transformed;
		}
	}
}
