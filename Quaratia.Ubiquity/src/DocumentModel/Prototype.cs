/*
 * Keeps the prototype export settings for a design document and renders a browsable HTML prototype
 * from them. Save and Load persist the destination folder, the annotation and rich-text flags, the
 * link style, the design document and the element field list as named entries. Render writes a
 * start frameset, a site tree page and copied resource files, then an HTML page and a
 * "<page>_files" folder with script and images for each sitemap node, and then opens the start
 * page in a browser. The element field list is reconciled against the document's diagram object
 * property key every time it is read.
 */
using System;
using System.Xml;
using System.Collections;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.DocumentModel.Objects;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Diagnostics;
using System.IO;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class Prototype : PersistableObject
	{
		/// <summary>
		/// Set only by the DesignDocument constructor or by Load; the (doc, id) constructor leaves
		/// it null until Load runs.
		/// </summary>
		private DesignDocument _Document;

		private string _DestinationFolder = "";
		/// <summary>
		/// The frame template, the script template and the resource folder are fixed locations
		/// under the application settings path.
		/// </summary>
		private string _FrameTemplatePath = ApplicationFiles.SettingsPath + "\\Prototype_Files\\FrameTemplate.html";
		private string _PrototypeTemplatePath = ApplicationFiles.SettingsPath + "\\Prototype_Files\\PrototypeTemplate.xml";
		private string _ResourcesFolder = ApplicationFiles.SettingsPath + "\\Prototype_Files\\Resources";
		/// <summary>
		/// Holds SelectObject items whose TextValue is compared against property key names when the
		/// list is reconciled.
		/// </summary>
		private ArrayList _ElementFields = new ArrayList();
		private bool _ShowAnnotations = true;
		private PrototypeLinkStyle _LinkStyle = PrototypeLinkStyle.DisplayMultipleTargetsOnly;
		private bool _RichTextAsImage = false;

		public Prototype(DesignDocument doc) : base(doc)
		{
			_Document = doc;
		}

		public Prototype(PersistableDocument doc, Guid id) : base(doc, id)
		{
		}

		public string DestinationFolder
		{
			get
			{
				return _DestinationFolder;
			}
			set
			{
				_DestinationFolder = value;
			}
		}

		public ArrayList ElementFields
		{
			get
			{
				// Reading this property has a side effect: it adds and removes fields against the
				// current property key, so _Document must already be set.
				InitializeElementFields();
				return _ElementFields;
			}
		}

		public bool ShowAnnotations
		{
			get
			{
				return _ShowAnnotations;
			}
			set
			{
				_ShowAnnotations = value;
			}
		}

		public PrototypeLinkStyle LinkStyle
		{
			get
			{
				return _LinkStyle;
			}
			set
			{
				_LinkStyle = value;
			}
		}

		public bool RichTextAsImage
		{
			get
			{
				return _RichTextAsImage;
			}
			set
			{
				_RichTextAsImage = value;
			}
		}

		public override string TypeName
		{
			get
			{
				return "Quaratia:Prototype";
			}
		}

		public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			// DESTINATION FOLDER
			Scalar destFolder = new Scalar(_DestinationFolder, ctx.DocumentContext);
			// Booleans are stored as bool.ToString() ("True"/"False") and the link style as its
			// enum name, which Load parses back.
			ctx.SaveEntry("destination-folder", destFolder);

			// SHOW ANNOTATIONS
			Scalar showAnns = new Scalar(_ShowAnnotations.ToString(), ctx.DocumentContext);
			ctx.SaveEntry("show-annotations", showAnns);

			// RICH TEXT AS IMAGE
			Scalar textAsImage = new Scalar(_RichTextAsImage.ToString(), ctx.DocumentContext);
			ctx.SaveEntry("text-as-image", textAsImage);

			// LINK STYLE
			Scalar linkStyle = new Scalar(_LinkStyle.ToString(), ctx.DocumentContext);
			ctx.SaveEntry("link-style", linkStyle);

			// DESIGN DOCUMENT
			ObjectReference designDocument = new ObjectReference(_Document, ctx.DocumentContext);
			ctx.SaveEntry("design-document", designDocument);

			// ELEMENT FIELDS
			OrderedList elmList = new OrderedList(ctx.DocumentContext);
			// Entry order follows the list order, so the field order survives a save and load.
			ctx.SaveEntry("element-fields", elmList);
			foreach (SelectObject selObj in _ElementFields)
			{
				elmList.SaveEntry(new ObjectReference(selObj, ctx.DocumentContext));
			}
		}

		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			_DestinationFolder = (string) ((Scalar) ctx.GetEntry("destination-folder")).Value;
			// Any stored value other than exactly "False" yields true, so a lowercase "false" is
			// read as true.
			_ShowAnnotations = (! ((Scalar) ctx.GetEntry("show-annotations")).Value.Equals("False"));

			// A missing text-as-image entry is allowed and leaves the flag false.
			if(ctx.GetEntry("text-as-image") != null)
				_RichTextAsImage = (! ((Scalar) ctx.GetEntry("text-as-image")).Value.Equals("False"));
			else
				_RichTextAsImage = false;

			// The parse ignores case, so "displaymultipletargetsonly" matches; a name that is not
			// a PrototypeLinkStyle member throws.
			_LinkStyle = (PrototypeLinkStyle) Enum.Parse(typeof(PrototypeLinkStyle), (string) ((Scalar) ctx.GetEntry("link-style")).Value, true);
			_Document = (DesignDocument) ((ObjectReference) ctx.GetEntry("design-document")).ReferredObject;

			OrderedList elmList = (OrderedList) ctx.GetEntry("element-fields");
			// Items are appended without clearing the list first.
			foreach (Quaratia.Ubiquity.DocumentModel.Saving.Saveable savEntry in elmList.Entries)
			{
				ObjectReference savObj = (ObjectReference) savEntry;
				_ElementFields.Add((SelectObject) savObj.ReferredObject);
			}
		}

		private void InitializeElementFields()
		{
			DocumentPropertyKey key = _Document.GetPropertyKey("Quaratia::DiagramObject");
			// No special fields are passed, so the list is reconciled against the key names alone.
			InitializeFields(_ElementFields, key, new string[] {});
		}

		/// <summary>
		/// Builds the wanted names as the special fields followed by the key names; for example,
		/// special ["A"] and key names ["x","y"] give ["A","x","y"]. It adds a SelectObject for
		/// each wanted name not found and then removes items whose TextValue is not a wanted name.
		/// </summary>
		private void InitializeFields(ArrayList fieldsArrayList, DocumentPropertyKey propertyKey, string[] specialFields)
		{
			int nrOfSpecialFields = specialFields.Length;
			string[] newFields = new String[propertyKey.KeyNames.Length + nrOfSpecialFields];
			int index = 0;
			for(index = 0; index < nrOfSpecialFields; index ++)
				newFields[index] = specialFields[index];
			for(int i = nrOfSpecialFields; i < newFields.Length; i ++)
				newFields[i] = propertyKey.KeyNames[i - nrOfSpecialFields];

			for(int i = 0; i < newFields.Length; i ++)
			{
				string currentString = newFields[i];
				bool found = false;
				foreach(SelectObject selObj in fieldsArrayList)
				{
					if(selObj.TextValue.Equals(currentString))
					{
						found = true;
						break;
					}
				}

				if(! found)
					if(i >= nrOfSpecialFields)
						fieldsArrayList.Add(new SelectObject(ContainingDocument, propertyKey.GetPropertyName(currentString), true));
					else
						fieldsArrayList.Add(new SelectObject(ContainingDocument, currentString, true));
			}

			do
			{
				// Walking from the end keeps the indexes of unvisited items valid after each
				// RemoveAt.
				for(int i = fieldsArrayList.Count - 1; i >= 0; i --)
				{
					string currentString = ((SelectObject) fieldsArrayList[i]).TextValue;
					bool found = false;
					foreach(string str in newFields)
					{
						if(str.Equals(currentString))
						{
							found = true;
							break;
						}
					}

					if(! found)
						fieldsArrayList.RemoveAt(i);
				}
			} while(newFields.Length < fieldsArrayList.Count);
		}
		/// <summary>
		/// The steps run in order, and an exception in any step skips the rest and the browser
		/// launch, showing only a generic message box.
		/// </summary>
		public void Render()
		{
			try
			{
				GenerateFrameSet();
				GenerateSiteTree();
				CopyPrototypeResources();
				GeneratePages();
				// Matches the path GenerateFrameSet writes, so the browser opens the frameset.
				string fileName = _DestinationFolder + "/" + _Document.Name + "_Start.html";

				Process p = new Process();

				p.StartInfo.FileName = "iexplore";

				// The path is quoted so that spaces in the folder or document name survive as a
				// single argument.
				p.StartInfo.Arguments = "\"" + fileName + "\"";

				p.Start();
			}
			catch(Exception ex)
			{
				Debug.Assert(false, ex.Message, ex.StackTrace);
				MessageBox.Show("There was a problem generating the prototype.\nPlease try again or contact support@vendor.example.", "Error");
			}
		}

		private void GeneratePages()
		{
			// Each node yields one HTML page plus one "<page>_files" folder, named after the page.
			foreach(Node node in _Document.Sitemap.Tree.All)
			{
				Page page = _Document.Sitemap.GetPage(node);
				// A fresh context per page keeps one page's HTML buffer and state from leaking
				// into the next.
				HtmlRenderingContext hrc = new HtmlRenderingContext();
				hrc.RichTextAsImage = _RichTextAsImage;
				// Each page gets its own "<page>_files" folder for its script and images. The path
				// is joined with "/" only, as Image.Save hands it to GDI+ unmapped.
				string pageFolderPath = _DestinationFolder.Replace('\\', '/') + "/" + page.Name + "_files";

				if(! Directory.Exists(pageFolderPath))
					Directory.CreateDirectory(pageFolderPath);

				// The script generator receives the same context after HTML rendering has filled
				// it, so the HTML is generated first.
				GenerateHTMLFile(page, hrc, pageFolderPath);
				GenerateScriptFile(page, hrc, pageFolderPath);
			}
		}

		private void GenerateScriptFile(Page page, HtmlRenderingContext hrc, string pageFolderPath)
		{
			// The script template is reloaded from disk for every page.
			XmlDocument prototypeFile = new XmlDocument();
			prototypeFile.Load(_PrototypeTemplatePath);

			string path = pageFolderPath + "/ubiquity_script.js";
			// File.Create followed by Close leaves an empty file, which CreateText then
			// overwrites.
			FileStream fs = File.Create(path);
			fs.Close();
			StreamWriter w = File.CreateText(path);
			w.Write(PageScriptGenerator.GeneratePageScript(_Document, page, prototypeFile, pageFolderPath, _ShowAnnotations, _ElementFields, _LinkStyle, hrc));
			w.Close();
		}

		private void GenerateHTMLFile(Page page, HtmlRenderingContext hrc, string pageFolderPath)
		{
			// The page sits directly in the destination folder, and its script and images are
			// referenced relative to it in "<page>_files".
			string path = _DestinationFolder + "/" + page.Name + ".html";

			FileStream fs = File.Create(path);
			fs.Close();
			StreamWriter w = File.CreateText(path);

			hrc.Html.Append("<HTML><BODY>");

			// Objects from the active template are rendered before the page's own objects, so they
			// come first in the HTML.
			if(page.Diagram.ActiveTemplate != null)
			{
				foreach(DiagramObject dObj in (page.Diagram.ActiveTemplate.Diagram.DiagramObjects))
					RenderDiagramObjectHTML(dObj, null, hrc, pageFolderPath);
			}

			foreach(DiagramObject dObj in (page.Diagram.DiagramObjects))
				RenderDiagramObjectHTML(dObj, null, hrc, pageFolderPath);

			hrc.Html.Append("</BODY></HTML>");

			// The script reference goes just before the closing body tag, after every rendered
			// element.
			hrc.Html.Replace("</BODY>", "<SCRIPT src=\"" + page.Name + "_files/ubiquity_script.js\"></SCRIPT></BODY>");

			w.Write(hrc.Html.ToString());
			w.Close();
		}

		/// <summary>
		/// Reference objects are flattened with the reference as parent, and template objects with
		/// a null parent. Only other objects render, with the parent passed to GetScriptObjectId
		/// for file names.
		/// </summary>
		private void RenderDiagramObjectHTML(DiagramObject dObj, DiagramObject parent, HtmlRenderingContext hrc, string pageFolderPath)
		{
			if(typeof(ReferenceDiagramObject).IsInstanceOfType(dObj))
			{
				ReferenceDiagramObject refObj = (ReferenceDiagramObject) dObj;
				foreach(DiagramObject dObjIn in refObj.ContainedReference.Diagram.DiagramObjects)
					RenderDiagramObjectHTML(dObjIn, refObj, hrc, pageFolderPath);
			}
			else if(typeof(TemplateDiagramObject).IsInstanceOfType(dObj))
			{
				TemplateDiagramObject templObj = (TemplateDiagramObject) dObj;
				foreach(DiagramObject dObjIn in templObj.ContainedReference.Diagram.DiagramObjects)
					RenderDiagramObjectHTML(dObjIn, null, hrc, pageFolderPath);
			}
			else
			{
				hrc.Parent = parent;
				hrc.CurrentObject = dObj;
				// Takes the last path segment, for example "C:/out/Home_files" gives "Home_files";
				// this relies on GeneratePages having turned backslashes into "/".
				hrc.ResourcePath = pageFolderPath.Substring(pageFolderPath.LastIndexOf("/") + 1, pageFolderPath.Length - pageFolderPath.LastIndexOf("/") - 1);

				try
				{
					if(typeof(ImageBox).IsInstanceOfType(dObj))
					{
						ImageBox imgBox = (ImageBox) dObj;
						// The extension is set before Render, so the rendered HTML can use it.
						hrc.ImageFileExtension = imgBox.ImageFileExtension;
					}

					dObj.Render(new DiagramRenderingContext(hrc, DiagramRenderType.Html));

					if(typeof(ImageBox).IsInstanceOfType(dObj))
					{
						ImageBox imgBox = (ImageBox) dObj;
						try
						{
							// In-memory bitmaps and images without an extension are written as
							// PNG; other images keep their raw format and extension, named by
							// their script object id.
							if(imgBox.DisplayedImage.RawFormat.Equals(ImageFormat.MemoryBmp) || imgBox.ImageFileExtension.Length == 0)
								imgBox.DisplayedImage.Save(pageFolderPath + "/" + hrc.GetScriptObjectId(parent, dObj) + ".png", ImageFormat.Png);
							else
								imgBox.DisplayedImage.Save(pageFolderPath + "/" + hrc.GetScriptObjectId(parent, dObj) + imgBox.ImageFileExtension, imgBox.DisplayedImage.RawFormat);
						}
						catch
						{
							// A failed image save only asserts in debug builds, and the page keeps
							// rendering.
							Debug.Assert(false, "Error saving prototype image.");
						}
					}
					else if(typeof(RichTextPanel).IsInstanceOfType(dObj) && hrc.RichTextAsImage)
					{
						RichTextPanel richTextPanel = (RichTextPanel) dObj;
						
						// Create a temporary diagram
						Diagram chunkDiagram = new Diagram(false, ContainingDocument, new DiagramObjectCollection(richTextPanel));
						// The panel alone is placed in a temporary diagram so that its bitmap can
						// be written as a PNG named by the same script id; save errors are
						// ignored.
						Image img = chunkDiagram.RenderBitmap(true, false);
						try
						{
							img.Save(pageFolderPath + "/" + hrc.GetScriptObjectId(parent, dObj) + ".png", ImageFormat.Png);
						}
						catch {}
					}
				}
				catch(Exception ex)
				{
					// An error in one object is asserted and skipped, so the remaining objects
					// still render.
					Debug.Assert(false, ex.Message, ex.StackTrace);
				}
			}
			
		}

		private void CopyPrototypeResources()
		{
			string resFolder = _DestinationFolder + "\\Resources";

			if(! Directory.Exists(resFolder))
				Directory.CreateDirectory(resFolder);

			string[] files = Directory.GetFiles(_ResourcesFolder);
			foreach(string fileName in files)
			{
				// A leading backslash goes before the name, so "...\Resources\plus.gif" gives
				// "\plus.gif" and can be appended to resFolder. The name is cut by GetFileName,
				// since the listed paths use the platform's separator.
				string shortFileName = "\\" + Path.GetFileName(fileName);
				// Existing copies are overwritten, and the attributes are reset to Normal so that
				// a read-only source does not block the next overwrite.
				File.Copy(fileName, resFolder + shortFileName, true);
				File.SetAttributes(resFolder + shortFileName, System.IO.FileAttributes.Normal);
			}
		}

		private void GenerateSiteTree()
		{
			string path = _DestinationFolder + "/SiteTree.html";

			FileStream fs = File.Create(path);
			fs.Close();

			string siteTreeHTML = @"<HTML><BODY><HEAD><STYLE>a{font-family:arial;font-size:10pt;text-decoration:none;color:#000099}</STYLE></HEAD>
<A href=# onclick='parent.CloseSitemap()' style='font-size:8pt'>Close Sitemap</A><br><br>
" ;

			AddScript(ref siteTreeHTML);
			// Each top-level child starts a root table, and its descendants nest inside it
			// recursively.
			Node[] children = _Document.Sitemap.Tree.Children;
			foreach(Node node in children)
			{
				AddNode(node, ref siteTreeHTML, true);
			}

			siteTreeHTML += "</BODY></HTML>";

			StreamWriter w = File.CreateText(path);
			w.Write(siteTreeHTML);
			w.Close();
		}

		private void AddNode(Node pageNode, ref string html, bool isRoot)
		{
			string pageName = _Document.Sitemap.GetPage(pageNode).Name;
			// The page name with spaces removed becomes the span id that the highlight script
			// function looks up.
			string ID = pageName.Replace(" ", "");
			html += @"
<TABLE BORDER=""0"" cellspacing=""0"" cellpadding=""0"">
	<TR>";
			// Leaf nodes get a 30-pixel spacer and no toggle, while parent nodes get a 13-pixel
			// spacer plus a minus icon that calls ToggleDiv; root nodes get no spacer.
			if(pageNode.IsLeafNode)
			{
				if(! isRoot)
					html += @"
		<TD WIDTH=""30"" nowrap>&nbsp;</TD>";

				html += @"
		<TD nowrap><A href=""" + pageName + @".html"" target=""mainFrame""><IMG SRC=""Resources/doc.gif"" align=absMiddle border=0><SPAN id=""" + ID + @""">" +
					pageName + @"</SPAN></A><DIV id=""" + pageNode.UniqueIdentifierForScript + @""">";
			}
			else
			{
				if(! isRoot)
					html += @"
		<TD WIDTH=""13"" nowrap>&nbsp;</TD>";

				html += @"
		<TD nowrap><A onClick=""ToggleDiv(this, '" + pageNode.UniqueIdentifierForScript + @"')""><IMG SRC=""Resources/minus.gif""></A>&nbsp;&nbsp;<A href=""" + pageName + @".html"" target=""mainFrame""><IMG SRC=""Resources/doc.gif"" align=absMiddle border=0><SPAN id=""" + ID + @""">" + 
					pageName + @"</SPAN></A><DIV id=""" + pageNode.UniqueIdentifierForScript + @""">";

				// Children are written inside the DIV keyed by UniqueIdentifierForScript, which is
				// the block ToggleDiv shows or hides.
				Node[] children = pageNode.Children;

				foreach(Node childNode in children)
					AddNode(childNode, ref html, false);
			}

			html += @"
			</DIV>
		</TD>
	</TR>
</TABLE>";
		}

		private void AddScript(ref string html)
		{
			// Loading plus.gif into an Image object up front means the collapsed icon is already
			// loaded when ToggleDiv first switches to it.
			html += @"
<SCRIPT LANGUAGE=""JavaScript"">
image1 = new Image();
image1.src = 'Resources/plus.gif';

function CloseSitemap()
{
	parent.URL = parent.mainFrame.URL
}

function ToggleDiv(node, id)
{
	sibling = document.getElementById(id);
	if (sibling.style.display == 'none')
	{
		if (node.children.length > 0)
		{
			if (node.children.item(0).tagName == ""IMG"")
			{
				node.children.item(0).src = ""Resources/minus.gif"";
			}
		}

		sibling.style.display = '';
	}
	else
	{
		if (node.children.length > 0)
		{
			if (node.children.item(0).tagName == ""IMG"")
			{
				node.children.item(0).src = ""Resources/plus.gif"";
			}
		}
		sibling.style.display = 'none';
	}
}

var currentPage = null;

function highlight(id)
{
	if (currentPage != null)
	{
		currentPage.style.backgroundColor = '#FFFFFF';
		currentPage.style.paddingLeft = '0px';
		currentPage.style.paddingRight = '0px';
		currentPage.style.border = '0px solid #666666';
	}
	
	currentPage = document.getElementById(id);
	currentPage.style.backgroundColor = '#DDDDDD';
	currentPage.style.paddingLeft = '3px';
	currentPage.style.paddingRight = '3px';
	currentPage.style.border = '1px solid #666666';
}

</SCRIPT>";
		}

		private void GenerateFrameSet()
		{
			// The frameset is written under the document name with "_Start.html", the same file
			// Render opens.
			string path = _DestinationFolder + "/" + _Document.Name + "_Start.html";

			FileStream fs = File.Create(path);
			fs.Close();
			
			StreamReader r = File.OpenText(_FrameTemplatePath);
			String strFrame = r.ReadToEnd();

			// The placeholder is replaced with the first top-level page's HTML file; if the tree
			// has no children, it stays in the output unchanged.
			if(! _Document.Sitemap.Tree.IsLeafNode)
				strFrame = strFrame.Replace("{Ubiquity:FirstPage.Path}", _Document.Sitemap.GetPage(_Document.Sitemap.Tree.Children[0]).Name + ".html");

			StreamWriter w = File.CreateText(path);
			w.Write(strFrame);
			w.Close();
		}
	}
}
