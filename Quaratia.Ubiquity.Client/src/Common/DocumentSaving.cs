/*
 * Converts a DesignDocument to and from GZip-compressed XML, with file-path overloads wrapping the
 * stream overloads. Saving fills an XmlDocument through XmlDocumentSavingContext and writes it
 * through a GZip stream; loading decompresses and parses it, then XmlDocumentLoadingContext
 * rebuilds the document.
 */
using System.Xml;
using System.IO;

using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Saving;
using ICSharpCode.SharpZipLib.GZip;

namespace Quaratia.Ubiquity.Client.Common
{
	public class DocumentSaving
	{
		/// <summary>
		/// Private, so the class is used only through its static methods.
		/// </summary>
		private DocumentSaving()
		{}

		public static void Save(Quaratia.Ubiquity.DocumentModel.DesignDocument doc, string filename)
		{
			// The document is serialized in memory first, so an existing file is kept if saving fails.
			MemoryStream str = new MemoryStream();
			Save(doc, str);
			File.WriteAllBytes(filename, str.ToArray());
		}

		public static void Save(Quaratia.Ubiquity.DocumentModel.DesignDocument doc, System.IO.Stream str)
		{
			System.Xml.XmlDocument xmldoc = new System.Xml.XmlDocument();
			XmlDocumentSavingContext ctx = new XmlDocumentSavingContext(doc, xmldoc);
			ctx.Save();

			GZipOutputStream zipstream = new GZipOutputStream(str);
			xmldoc.Save(zipstream);
			// Closing finishes the compressed data; without it the gzip output is incomplete.
			zipstream.Close();
		}

		public static Quaratia.Ubiquity.DocumentModel.DesignDocument Load(string filename)
		{
			System.IO.Stream str = File.Open(filename, FileMode.Open);
			Quaratia.Ubiquity.DocumentModel.DesignDocument doc = Load(str);
			str.Close();
			return doc;
		}

		public static Quaratia.Ubiquity.DocumentModel.DesignDocument Load(System.IO.Stream str)
		{
			System.Xml.XmlDocument xmldoc = new System.Xml.XmlDocument();
			// With no resolver, parsing fetches no external DTDs or entities.
			xmldoc.XmlResolver = null;
			GZipInputStream zipstream = new GZipInputStream(str);
			xmldoc.Load(zipstream);
			zipstream.Close();
			// The whole XML tree is parsed before the loading context rebuilds the document from
			// it.
			XmlDocumentLoadingContext ctx = new XmlDocumentLoadingContext(xmldoc);
			return ctx.Load();
		}
	}
}
