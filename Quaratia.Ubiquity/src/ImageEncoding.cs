/*
 * Converts images to and from base64 text stored as a CDATA child of an XML "Image" element. Bytes
 * are streamed through a CryptoStream with a ToBase64Transform or FromBase64Transform, in chunks
 * that pass through one static 4096-byte buffer shared by both directions.
 */
using System.Drawing;
using System.IO;
using System.Security.Cryptography;
using System.Xml;

namespace Quaratia.Ubiquity
{
	public class ImageEncoding
	{
		private const int BUFFER_SIZE = 4096;
		private static byte[] _Buffer = new byte[BUFFER_SIZE] ;

        private ImageEncoding()
        {
        }
        
        public static string EncodeBinaryToBase64(Stream data)
        {
            MemoryStream output = new MemoryStream();
            
            // Rewinding means the whole stream is encoded whatever its position, so the stream
            // must be seekable.
            data.Seek(0, SeekOrigin.Begin);
            int current;
            CryptoStream cs = new CryptoStream(data, new ToBase64Transform(), CryptoStreamMode.Read);
			// Reads until Read returns 0; the last pass writes zero bytes, which is harmless.
			do{
				current = cs.Read(_Buffer, 0, BUFFER_SIZE);
				output.Write(_Buffer, 0, current);
			} while(current > 0);

			output.Flush();
			
			// The output is rewound before reading, because ReadToEnd starts at the current
			// position, which is the end after the writes.
			output.Seek(0, SeekOrigin.Begin);
			StreamReader reader = new StreamReader(output);
			return reader.ReadToEnd();

        }
        
        public static Stream DecodeBase64ToBinary(string data)
        {
            MemoryStream temp = new MemoryStream();
            MemoryStream output = new MemoryStream();

            StreamWriter tempWriter = new StreamWriter(temp);
            tempWriter.Write(data);
            tempWriter.Flush();

            // The text is rewound so the decoder reads it from its first character.
            temp.Seek(0, SeekOrigin.Begin);

            CryptoStream cs = new CryptoStream(temp, new FromBase64Transform(), CryptoStreamMode.Read);
			int current;
			do{
				current = cs.Read(_Buffer, 0, BUFFER_SIZE);
				output.Write(_Buffer, 0, current);
			} while(current > 0);

			output.Flush();
			// The caller receives an open stream positioned at its start and owns it from then on.
			output.Seek(0, SeekOrigin.Begin);

            return output;

        }
      
        public static XmlNode EncodeImageToNode(Image image, XmlDocument doc)
        {
            XmlNode node = doc.CreateElement("Image");

            Stream imageData = new MemoryStream();
            
            // The image is saved to a temporary file and read back so that its encoded bytes can
            // be base64-encoded; the file is closed and deleted once encoding is done.
            string tmpfilename = System.IO.Path.GetTempFileName();
            
            image.Save(tmpfilename);
            imageData = File.Open(tmpfilename, FileMode.Open);
            
            string encoded = EncodeBinaryToBase64(imageData);
            imageData.Close();
            File.Delete(tmpfilename);

            XmlCDataSection data = doc.CreateCDataSection(encoded);
            node.AppendChild(data);
            
            return node;
        }
        
        public static Image DecodeImageFromNode(XmlNode node)
        {
            // The node's first child must be a CDATA section, as EncodeImageToNode writes it; any
            // other child makes the cast throw.
            XmlCDataSection data = (XmlCDataSection)node.FirstChild;
            Stream imageData = DecodeBase64ToBinary(data.Value);
            
            return Image.FromStream(imageData, false);
        }

	}
}
