using System;
using Quaratia.Ubiquity.Licensing;
using Xunit;

namespace Ubiquity.Tests
{
	public class CoreLicensingTests
	{
		[Fact]
		public void MadeUpKeysAreRefused()
		{
			// Expiry ticks for 2099 followed by 48 bytes that are no signature of the public key.
			byte[] forged = new byte[56];
			LicensingProvider.GetBytes(new DateTime(2099, 1, 1).Ticks).CopyTo(forged, 0);
			for (int i = 8; i < forged.Length; i++)
				forged[i] = (byte) (i * 37);
			string[] keys = { Convert.ToBase64String(forged), "not a key!", "", "QUJD" };

			DateTime expires;
			Assert.False(LicensingProvider.IsValidKeyNamePair("Jane Doe", keys, out expires));
			Assert.Equal(DateTime.MinValue, expires);
		}
	}
}
