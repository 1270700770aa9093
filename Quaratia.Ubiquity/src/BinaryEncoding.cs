/*
 * Converts between binary streams and Base64 text. Data is read through a CryptoStream with the
 * framework's ToBase64Transform or FromBase64Transform, and the output is collected in a
 * MemoryStream. Both methods share one static 4096-byte buffer and lock on it, so calls on
 * different threads run one at a time.
 */
using System.IO;
using System.Security.Cryptography;

namespace Quaratia.Ubiquity
{
	/// <summary>
	/// Summary description for BinaryEncoding.
	/// </summary>
	public class BinaryEncoding
	{
		private BinaryEncoding()
		{
		}

		private const int BUFFER_SIZE = 4096;
		private static byte[] _Buffer = new byte[BUFFER_SIZE];

		public static string EncodeBinaryToBase64(Stream data)
		{
			MemoryStream buffer = new MemoryStream();

			// The stream must be seekable. It is rewound here so the whole content is encoded,
			// whatever its current position.
			data.Seek(0, SeekOrigin.Begin);

			int read;
			CryptoStream cs = new CryptoStream(data, new ToBase64Transform(), CryptoStreamMode.Read);
			lock (_Buffer)
			{
				do
				{
					// The loop stops when Read returns 0; writing that last zero-length chunk
					// changes nothing.
					read = cs.Read(_Buffer, 0, BUFFER_SIZE);
					buffer.Write(_Buffer, 0, read);
				} while(read > 0);
			}

			buffer.Flush();
			buffer.Seek(0, SeekOrigin.Begin);

			StreamReader sr = new StreamReader(buffer);

			return sr.ReadToEnd();
		}

		public static Stream DecodeBase64ToBinary(string data)
		{
			MemoryStream m = new MemoryStream();
			MemoryStream buffer = new MemoryStream();

			// The text is written out as bytes first, because FromBase64Transform reads bytes.
			StreamWriter sw = new StreamWriter(m);
			sw.Write(data);
			sw.Flush();
			m.Seek(0, SeekOrigin.Begin);

			CryptoStream cs = new CryptoStream(m, new FromBase64Transform(), CryptoStreamMode.Read);

			int read;
			lock (_Buffer)
			{
				do
				{
					read = cs.Read(_Buffer, 0, BUFFER_SIZE);
					buffer.Write(_Buffer, 0, read);
				} while (read > 0);
			}
			
			buffer.Flush();
			// Rewound to the start so the caller can read the decoded bytes at once; the caller
			// owns the stream.
			buffer.Seek(0, SeekOrigin.Begin);

			return buffer;
		}
	}
}
