using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client;
using Quaratia.Ubiquity.Client.Common.DiagramEditor;
using Quaratia.Ubiquity.Client.Workspaces;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Libraries;
using Xunit;
using Button = Quaratia.Ubiquity.DocumentModel.Objects.Button;

namespace Ubiquity.Tests
{
	/// <summary>
	/// Drawing on the Home page's canvas of the program's main window (text, borders, placed
	/// references), rich-text formatting in place, and pasting.
	/// </summary>
	public class DrawingAndPasteTests : IDisposable
	{
		MainForm _Client;
		DiagramEditor _Editor;
		Control _Canvas;

		public DrawingAndPasteTests()
		{
			Environment.CurrentDirectory = Path.GetDirectoryName(typeof(MainForm).Assembly.Location);
			// An existing Libraries folder tells Initialize the default settings were copied before.
			Directory.CreateDirectory(Path.Combine(Application.LocalUserAppDataPath, "Libraries"));
			ApplicationFiles.Initialize();
			_Client = Program.CreateClient();
			_Client.Show();
			Application.DoEvents();
			foreach (object component in _Client.Workspaces)
				if (component is WireframeEditorWorkspace)
					_Editor = (DiagramEditor)((Control)component).Controls[0];
			foreach (Control c in _Editor.Controls)
				if (c is Panel)
					_Canvas = c.Controls[0];
			_Editor.GridStyle = GridStyle.None;
		}

		public void Dispose()
		{
			// An editor left open would be disposed with the window, yet its shared box is used again.
			_Editor.ClearCurrentEditor();
			_Client.Dispose();
		}

		void Call(Control c, string method, EventArgs e)
		{
			typeof(Control).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(c, new object[] { e });
		}

		void Mouse(string method, float x, float y)
		{
			Call(_Canvas, method, new MouseEventArgs(MouseButtons.Left, 1, (int)(x * 96), (int)(y * 96), 0));
		}

		RectangularDiagramObject Add(ILibraryElement element, float x, float y)
		{
			Point p = _Canvas.PointToScreen(new Point((int)(x * 96), (int)(y * 96)));
			Call(_Canvas, "OnDragDrop", new DragEventArgs(element.DropData, 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.Copy));
			return (RectangularDiagramObject)_Editor.Diagram.DiagramObjects[_Editor.Diagram.DiagramObjects.Count - 1];
		}

		RectangularDiagramObject Add(string widget, float x, float y)
		{
			return Add(_Client.Document.HtmlLibrary.GetLibraryElement(widget), x, y);
		}

		Bitmap Render()
		{
			Bitmap bmp = new Bitmap(_Canvas.Width, _Canvas.Height);
			using (Graphics gfx = Graphics.FromImage(bmp))
				Call(_Canvas, "OnPaint", new PaintEventArgs(gfx, new Rectangle(Point.Empty, bmp.Size)));
			return bmp;
		}

		static int DarkPixels(Bitmap bmp, Rectangle r)
		{
			int dark = 0;
			for (int x = r.Left; x < r.Right; x++)
				for (int y = r.Top; y < r.Bottom; y++)
					if (bmp.GetPixel(x, y).GetBrightness() < 0.3f)
						dark++;
			return dark;
		}

		[Fact]
		public void PasteWithNothingCopiedPastesNothing()
		{
			Clipboard.Clear();
			_Client.Paste();
			Assert.Empty(_Editor.Diagram.DiagramObjects);
		}

		[Fact]
		public void ButtonLeavesTheSharedTextFormatAlone()
		{
			Add("Button", 1, 1);
			Render();
			Assert.Equal(StringAlignment.Near, StringFormat.GenericTypographic.Alignment);
			Assert.Equal(StringTrimming.None, StringFormat.GenericTypographic.Trimming);
		}

		[Fact]
		public void BorderWidthInPointsDrawsAsWide()
		{
			Add("Rectangle", 1, 1);
			Mouse("OnMouseDown", 1.5f, 1.2f);
			Mouse("OnMouseUp", 1.5f, 1.2f);
			_Client.TextEditController.BorderWidth = 3;
			Mouse("OnMouseDown", 5, 5);
			// 3 points at 96 dpi are 4 pixels, along the left edge at x = 1 in.
			Assert.Equal(4, DarkPixels(Render(), new Rectangle(90, 130, 12, 1)));
		}

		[Fact]
		public void BoldThatWrapsTheWordOntoTheNextLineDoesNotThrow()
		{
			Add("Text Panel", 1, 2);
			Mouse("OnMouseDown", 1.5f, 2.05f);
			Call(_Canvas, "OnDoubleClick", EventArgs.Empty);
			ControlledRichTextBox rtb = (ControlledRichTextBox)_Editor.CurrentEditor;
			rtb.Text = "Big Sale today and more words";
			rtb.Select(19, 4);
			Assert.Equal(0, rtb.GetLineFromCharIndex(19));
			_Client.TextEditController.Bold = true;
			Assert.Equal(1, rtb.GetLineFromCharIndex(19));
			Assert.Matches(@"\\b more(\\fs\d+)?\\b0", rtb.Rtf);
		}

		[Fact]
		public void PlacedReferenceDrawsItsButtonLabel()
		{
			DesignDocument doc = _Client.Document;
			Reference reference = new Reference(doc);
			Button button = new Button(doc);
			button.Text = "Send";
			button.SetSize(new SizeF(1, 0.3f));
			reference.Diagram.DiagramObjects.Add(button);
			ReferenceLibraryElement element = new ReferenceLibraryElement(doc);
			doc.ReferenceLibrary.AddElement(element);
			element.ContainedReference = reference;
			Add(element, 2, 2);
			Assert.True(DarkPixels(Render(), new Rectangle(200, 196, 80, 22)) > 10);
		}
	}
}
