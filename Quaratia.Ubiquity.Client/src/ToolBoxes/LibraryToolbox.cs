/*
 * Provides the toolbox tab that shows a library of widget templates inside a docked
 * LibraryExplorer. Once a client is bound, the toolbox reads the current document's HtmlLibrary
 * and loads it into the explorer. If the document has none, it builds a library of eleven
 * ready-sized widgets, stores it on the document and then loads it. It reloads whenever the client
 * reports a document change, clears the explorer's selected link when the workspace takes focus,
 * and brings itself to the front when the outer object becomes a Reference or a Template.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Libraries;
using Button = Quaratia.Ubiquity.DocumentModel.Objects.Button;
using TextBox = Quaratia.Ubiquity.DocumentModel.Objects.TextBox;
using ComboBox = Quaratia.Ubiquity.DocumentModel.Objects.ComboBox;
using ListBox = Quaratia.Ubiquity.DocumentModel.Objects.ListBox;
using RadioButton = Quaratia.Ubiquity.DocumentModel.Objects.RadioButton;

namespace Quaratia.Ubiquity.Client.ToolBoxes
{
	public class LibraryToolbox: ToolBoxBase
	{		
		/// <summary>
		/// Explorer control that fills the toolbox; it is created once in the constructor and
		/// receives every library loaded by LoadHTMLLibrary.
		/// </summary>
		LibraryExplorer _LibraryExplorer;

		/// <summary>
		/// Only sets up the explorer here; nothing touches Client yet, so the library is loaded
		/// later in OnClientBound, when Client.Document can be read.
		/// </summary>
		public LibraryToolbox():base()
		{
			ImageIndex = (short) WidgetGalleryTabs.Library;
			_LibraryExplorer = new LibraryExplorer();			
			_LibraryExplorer.Dock = DockStyle.Fill;

			// Hides the explorer's own toolbar panel and fixes it to the HTML library type,
			// matching the HtmlLibrary it is given.
			_LibraryExplorer.ShowToolbarPanel = false;
			_LibraryExplorer.CurrentLibraryType = LibraryType.HTML;
			
			_LibraryExplorer.LibraryItemOnDropFinishedEvent += new EventHandler(LibraryExplorer_LibraryItemOnDropFinished);
			Controls.Add(_LibraryExplorer);

			// Enter/Leave and GotFocus/LostFocus are both wired to the same two handlers, so one
			// focus change can log twice.
			this.GotFocus += new EventHandler(gotfocus);
            this.Enter += new EventHandler(gotfocus);
            this.Leave += new EventHandler(lostfocus);
            this.LostFocus += new EventHandler(lostfocus);
        }

		/// <summary>
		/// Writes a trace line through System.Diagnostics.Debug, which is compiled out of builds
		/// without the DEBUG symbol.
		/// </summary>
		private void gotfocus(object sender, EventArgs e)
		{
			System.Diagnostics.Debug.WriteLine("libraryfocus");
		}

		private void lostfocus(object sender, EventArgs e)
		{
			System.Diagnostics.Debug.WriteLine("librarylostfocus");
		}

		public override string Caption
		{
			get { return "Widgets";	}
		}

		/// <summary>
		/// The subscriptions come before the first LoadHTMLLibrary, so a document change raised
		/// after binding also reaches Client_DocumentChanged.
		/// </summary>
		protected override void OnClientBound(EventArgs e)
		{
			Client.DocumentChanged += new EventHandler(Client_DocumentChanged);
			Client.OuterObjectChanged += new EventHandler(Client_OuterObjectChanged);
			Client.WorkspaceFocused += new EventHandler(Client_WorkspaceFocused);
			this.LoadHTMLLibrary();
			base.OnClientBound (e);
		}

		/// <summary>
		/// Taking focus here and clearing the explorer's selected link means a library item chosen
		/// earlier is not still selected after the user returns to the workspace.
		/// </summary>
		void Client_WorkspaceFocused(object sender, EventArgs e)
		{
			Focus();
			_LibraryExplorer.ClearSelectedLink();
		}

		/// <summary>
		/// Loads the new document's own HtmlLibrary, or builds and attaches a fresh one if it has
		/// none, so the explorer never keeps showing the previous document's widgets.
		/// </summary>
		public void Client_DocumentChanged(object sender, EventArgs e)
		{
			this.LoadHTMLLibrary();
		}

		/// <summary>
		/// Raises this toolbox only for Reference or Template outer objects; for any other outer
		/// object, including null, the tab order is left unchanged.
		/// </summary>
		public void Client_OuterObjectChanged(object sender, EventArgs e)
		{			
			if (this.Client.OuterObject is Reference || this.Client.OuterObject is Template)
				this.Client.BringToFront(this);
		}

		private void LibraryExplorer_LibraryItemOnDropFinished(object sender, EventArgs e)
		{
						
		}

		/// <summary>
		/// Reuses the document's library when it exists, so the default set below is built at most
		/// once per document, and later calls only reload what is stored on Client.Document.
		/// </summary>
		private void LoadHTMLLibrary()
		{
			Library library = this.Client.Document.HtmlLibrary;
			if (library != null)
				this._LibraryExplorer.LoadLibrary(library);
			else
			{
				// Each block below follows the same pattern: create a widget in the library's
				// containing document at (0,0), size it by moving one resize handle and calling
				// Resize, wrap it in a DiagramLibraryElement with a name and icon, and add it.
				// Elements are added in the order they appear here.
				library = new Quaratia.Ubiquity.Libraries.Library(this.Client.Document);
				{
					ImageBox image = new ImageBox(library.ContainingDocument);
					{
						image.Location = new PointF(0.0F, 0.0F);
						// Drags the bottom-right handle by (0.5, 0.5) from the origin, so both
						// width and height grow; Resize then applies the new extent to the image.
						ResizeBox resizeBox = image.ResizeBoxes[ResizeBoxPosition.BottomRight];
						// The displayed picture is taken from the same LibraryIcons image list
						// used for the element icons.
						image.LoadDisplayedImage(ImageListContainer.LibraryIconsImageList.Images[13],"");
						resizeBox.MoveBox(new SizeF(0.5f, 0.5f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
						image.Resize();
					}
					// Every element wraps its widget in its own library diagram; the name set here
					// is the label the element carries in the library.
					DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
					libraryElement.LibraryDiagram.DiagramObjects.Add(image);
					libraryElement.Name = "Image";
					libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.Image];
					library.AddElement(libraryElement);
				}
                {
                    RichTextPanel RTP = new RichTextPanel(library.ContainingDocument);
					{
                        RTP.Location = new PointF(0.0F, 0.0F);
						// Only the right handle is used, with a zero vertical offset, so only the
						// panel's width changes (by 1.5); its height stays as the constructor set
						// it.
						ResizeBox resizeBox = RTP.ResizeBoxes[ResizeBoxPosition.Right];
						resizeBox.MoveBox(new SizeF(1.5f, 0.0f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
                        RTP.Resize();
					}
					DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
                    libraryElement.LibraryDiagram.DiagramObjects.Add(RTP);
					libraryElement.Name = "Text Panel";
					libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.TextPanel];
					library.AddElement(libraryElement);
				}
				{
					Hyperlink hyperLink = new Hyperlink(library.ContainingDocument);
					{
						hyperLink.Location = new PointF(0.0F, 0.0F);
						// As with the text panel, only the width grows, by 1.0 here, through the
						// right handle.
						ResizeBox resizeBox = hyperLink.ResizeBoxes[ResizeBoxPosition.Right];
						resizeBox.MoveBox(new SizeF(1.0f, 0.0f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
						hyperLink.Resize();
					}
					DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
					libraryElement.LibraryDiagram.DiagramObjects.Add(hyperLink);
					libraryElement.Name = "Hyperlink";
					libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.Hyperlink];
					library.AddElement(libraryElement);
				}
				{
					RectangleObject rectangle = new RectangleObject(library.ContainingDocument);
					{
						rectangle.Location = new PointF(0.0F, 0.0F);
						// The rectangle is the only widget given explicit colours and a border
						// width before sizing; the others keep their constructor defaults.
						rectangle.BorderColor = Color.Black;
						rectangle.BorderWidth = 1.0F;
						rectangle.FillColor = Color.White;
						ResizeBox resizeBox = rectangle.ResizeBoxes[ResizeBoxPosition.BottomRight];
						resizeBox.MoveBox(new SizeF(1.75f, 0.75f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
						rectangle.Resize();
					}
					DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
					libraryElement.LibraryDiagram.DiagramObjects.Add(rectangle);
					libraryElement.Name = "Rectangle";
					libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.Rectangle];
					library.AddElement(libraryElement);
				}
                {
                    Button button = new Button(library.ContainingDocument);
                    {
                        button.Location = new PointF(0.0F, 0.0F);
                        ResizeBox resizeBox = button.ResizeBoxes[ResizeBoxPosition.BottomRight];
                        // A bottom-right move of (0.875, 0.25) widens and heightens the button;
                        // Text Field and Droplist below use 0.25 for height as well, while
                        // Rectangle, Text Area and List Box use 0.75.
                        resizeBox.MoveBox(new SizeF(0.875f, 0.25f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
                        button.Resize();
                    }
                    DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
                    libraryElement.LibraryDiagram.DiagramObjects.Add(button);
                    libraryElement.Name = "Button";
                    libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.Button];
                    library.AddElement(libraryElement);
                }
                {
                    TextBox textBox = new TextBox(library.ContainingDocument);
                    {
                        textBox.Location = new PointF(0.0F, 0.0F);
                        ResizeBox resizeBox = textBox.ResizeBoxes[ResizeBoxPosition.BottomRight];
                        resizeBox.MoveBox(new SizeF(1.75f, 0.25f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
                        textBox.Resize();
                    }
                    DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
                    libraryElement.LibraryDiagram.DiagramObjects.Add(textBox);
                    libraryElement.Name = "Text Field";
                    libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.TextField];
                    library.AddElement(libraryElement);
                }
                {
                    TextArea textArea = new TextArea(library.ContainingDocument);
                    {
                        textArea.Location = new PointF(0.0F, 0.0F);
                        ResizeBox resizeBox = textArea.ResizeBoxes[ResizeBoxPosition.BottomRight];
                        resizeBox.MoveBox(new SizeF(1.75f, 0.75f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
                        textArea.Resize();
                    }
                    DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
                    libraryElement.LibraryDiagram.DiagramObjects.Add(textArea);
                    libraryElement.Name = "Text Area";
                    libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.TextArea];
                    library.AddElement(libraryElement);
                }
                {
                    ComboBox comboBox = new ComboBox(library.ContainingDocument);
                    {
                        comboBox.Location = new PointF(0.0F, 0.0F);
                        ResizeBox resizeBox = comboBox.ResizeBoxes[ResizeBoxPosition.BottomRight];
                        resizeBox.MoveBox(new SizeF(1.75f, 0.25f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
                        // The handle is moved in code first and only then locked against the user;
                        // after this, the six handles listed cannot be dragged, and the other
                        // handles, such as Right, keep their default setting.
                        comboBox.ResizeBoxes[ResizeBoxPosition.Left].AllowUserMove = false;
                        comboBox.ResizeBoxes[ResizeBoxPosition.TopLeft].AllowUserMove = false;
                        comboBox.ResizeBoxes[ResizeBoxPosition.Top].AllowUserMove = false;
                        comboBox.ResizeBoxes[ResizeBoxPosition.BottomLeft].AllowUserMove = false;
                        comboBox.ResizeBoxes[ResizeBoxPosition.BottomRight].AllowUserMove = false;
                        comboBox.ResizeBoxes[ResizeBoxPosition.Bottom].AllowUserMove = false;
                        // Resize runs after the locks are set, and the moved bottom-right handle
                        // still determines the extent it applies.
                        comboBox.Resize();
                    }
                    DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
                    libraryElement.LibraryDiagram.DiagramObjects.Add(comboBox);
                    libraryElement.Name = "Droplist";
                    libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.DropList];
                    library.AddElement(libraryElement);
                }
                {
                    ListBox listBox = new ListBox(library.ContainingDocument);
                    {
                        listBox.Location = new PointF(0.0F, 0.0F);
                        ResizeBox resizeBox = listBox.ResizeBoxes[ResizeBoxPosition.BottomRight];
                        resizeBox.MoveBox(new SizeF(1.75f, 0.75f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
                        listBox.Resize();
                    }
                    DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
                    libraryElement.LibraryDiagram.DiagramObjects.Add(listBox);
                    libraryElement.Name = "List Box";
                    libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.ListBox];
                    library.AddElement(libraryElement);
                }	
                {
                    Checkbox box = new Checkbox(library.ContainingDocument);
                    {
                        box.Location = new PointF(0.0F, 0.0F);
                        // Checkbox and Radio Button both grow only in width, by 1, through the
                        // right handle.
                        ResizeBox resizeBox = box.ResizeBoxes[ResizeBoxPosition.Right];
                        resizeBox.MoveBox(new SizeF(1f, 0.0f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
                        box.Resize();
                    }
                    DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
                    libraryElement.LibraryDiagram.DiagramObjects.Add(box);
                    libraryElement.Name = "Checkbox";
                    libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.Checkbox];
                    library.AddElement(libraryElement);
                }
                {
                    RadioButton radioButton = new RadioButton(library.ContainingDocument);
                    {
                        radioButton.Location = new PointF(0.0F, 0.0F);
                        ResizeBox resizeBox = radioButton.ResizeBoxes[ResizeBoxPosition.Right];
                        resizeBox.MoveBox(new SizeF(1f, 0.0f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
                        radioButton.Resize();
                    }
                    DiagramLibraryElement libraryElement = new DiagramLibraryElement(library.ContainingDocument);
                    libraryElement.LibraryDiagram.DiagramObjects.Add(radioButton);
                    libraryElement.Name = "Radio Button";
                    libraryElement.LibraryIcon = ImageListContainer.LibraryIconsImageList.Images[(int) LibraryItemIconImages.RadioButton];
                    library.AddElement(libraryElement);
                }
                // Storing the library on the document before loading it is what makes the next
                // call take the reuse branch instead of rebuilding.
                this.Client.Document.HtmlLibrary = library;
				this._LibraryExplorer.LoadLibrary(library);
			}			
		}
	}
}
