/*
 * Tests that drive the wireframe canvas of the client's DiagramEditor by calling Control's
 * protected On* handlers through reflection, with positions given in inches and turned into pixels
 * at 96 per inch. The constructor finds the editor and its canvas control once per test and fixes
 * the grid so that drops and drags land on known quarter-inch values. Render paints the canvas
 * into a bitmap, and Drawn or DarkPixels probe regions of it to check what was drawn. Most tests
 * end with UndoRedo, which asserts the undone state and then redoes, so the state the test built
 * comes back.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Client.Common.DiagramEditor;
using Quaratia.Ubiquity.Client.ToolBoxes;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Libraries;
using Xunit;
using Button = System.Windows.Forms.Button;
using ListBox = System.Windows.Forms.ListBox;
using TextBox = Quaratia.Ubiquity.DocumentModel.Objects.TextBox;
using WidgetButton = Quaratia.Ubiquity.DocumentModel.Objects.Button;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The wireframe canvas in the program's main window, on the Home page: the mouse is driven
	/// through the canvas control, commands through the menus, undo and redo through the window.
	/// </summary>
	public class CanvasTests : ClientFixture
	{
		DiagramEditor _Editor;
		Control _Canvas;

		public CanvasTests()
		{
			_Editor = Find<DiagramEditor>(_Client);
			// The canvas is taken to be the first child of the editor's Panel child; if there were
			// several Panels, the last one found would win.
			foreach (Control c in _Editor.Controls)
				if (c is Panel)
					_Canvas = c.Controls[0];
			// With a quarter-inch snapping grid, a drop at 0.6 in ends at 0.5 in, as the first
			// test expects; GridStyle.None keeps grid lines out of the bitmaps, so any non-white
			// pixel found by Drawn belongs to an object.
			_Editor.GridSize = new SizeF(0.25f, 0.25f);
			_Editor.SnapToGrid = true;
			_Editor.GridStyle = GridStyle.None;
		}

		public override void Dispose()
		{
			// An editor left open would be disposed with the window, yet its shared box is used again.
			_Editor.ClearCurrentEditor();
			base.Dispose();
		}

		Diagram Diagram { get { return _Editor.Diagram; } }

		/// <summary>
		/// The check runs between Undo and Redo, so it sees the state before the last command, and
		/// the test carries on with that command back in place.
		/// </summary>
		void UndoRedo(Action undone)
		{
			_Client.Undo();
			undone();
			_Client.Redo();
		}

		/// <summary>
		/// The On* handlers are protected, so they are found by name through reflection; this works
		/// only for names that Control declares once, since GetMethod throws when a name is
		/// overloaded.
		/// </summary>
		void Call(Control c, string method, EventArgs e)
		{
			typeof(Control).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(c, new object[] { e });
		}

		/// <summary>
		/// Truncates rather than rounds: 0.6 in gives 57 pixels (57.6), and 1.5 in gives 144.
		/// </summary>
		static Point Px(float x, float y) { return new Point((int)(x * 96), (int)(y * 96)); }

		/// <summary>
		/// A single left-button press with no wheel delta, in the canvas's client coordinates.
		/// </summary>
		void Mouse(string method, float x, float y)
		{
			Point p = Px(x, y);
			Call(_Canvas, method, new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
		}

		void Drag(float x1, float y1, float x2, float y2)
		{
			Mouse("OnMouseDown", x1, y1);
			Mouse("OnMouseMove", x2, y2);
			Mouse("OnMouseUp", x2, y2);
		}

		void Click(float x, float y)
		{
			Mouse("OnMouseDown", x, y);
			Mouse("OnMouseUp", x, y);
		}

		/// <summary>
		/// Unlike MouseEventArgs, DragEventArgs carries screen coordinates, so the point is passed
		/// through PointToScreen; there are no key states, all effects are allowed, and Copy is the
		/// chosen effect.
		/// </summary>
		void Drop(IDataObject data, float x, float y)
		{
			Point p = _Canvas.PointToScreen(Px(x, y));
			Call(_Canvas, "OnDragDrop", new DragEventArgs(data, 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.Copy));
		}

		/// <summary>
		/// Drops the gallery's widget of that name with its top-left corner at x, y.
		/// </summary>
		RectangularDiagramObject Add(string widget, float x, float y)
		{
			Drop(_Client.Document.HtmlLibrary.GetLibraryElement(widget).DropData, x, y);
			return (RectangularDiagramObject)Diagram.DiagramObjects[Diagram.DiagramObjects.Count - 1];
		}

		/// <summary>
		/// The clip rectangle covers the whole canvas, so everything is painted; the caller owns
		/// the returned bitmap.
		/// </summary>
		Bitmap Render()
		{
			Bitmap bmp = new Bitmap(_Canvas.Width, _Canvas.Height);
			using (Graphics gfx = Graphics.FromImage(bmp))
				Call(_Canvas, "OnPaint", new PaintEventArgs(gfx, new Rectangle(Point.Empty, bmp.Size)));
			return bmp;
		}

		/// <summary>
		/// Both edges are inclusive, and the region is clipped to the bitmap, whose last pixel sits
		/// at Width - 1. For example, (1.93, 1.93, 0.02, 0.02) in becomes Round(185.28, 185.28,
		/// 1.92, 1.92), which is 185, 185, 2, 2, so pixels 185 to 187 are checked on each axis.
		/// </summary>
		static bool Drawn(Bitmap bmp, RectangleF inches)
		{
			Rectangle r = Rectangle.Intersect(new Rectangle(0, 0, bmp.Width - 1, bmp.Height - 1),
				Rectangle.Round(new RectangleF(inches.X * 96, inches.Y * 96, inches.Width * 96, inches.Height * 96)));
			for (int x = r.Left; x <= r.Right; x++)
				for (int y = r.Top; y <= r.Bottom; y++)
					if (bmp.GetPixel(x, y).ToArgb() != Color.White.ToArgb())
						return true;
			return false;
		}

		/// <summary>
		/// Unlike Drawn, Right and Bottom are exclusive here; a pixel counts as dark when its
		/// brightness is below 0.3.
		/// </summary>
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
		public void EachGalleryWidgetDropsAtThePointAndIsDrawn()
		{
			ILibraryElement[] widgets = _Client.Document.HtmlLibrary.Elements;
			Bitmap before = Render();
			for (int i = 0; i < widgets.Length; i++)
			{
				// Three widgets go in each row, 2.5 in apart, and the rows are 1 in apart because
				// i / 3 is integer division. For i = 4, the drop at (3.1, 1.6) snaps to the
				// expected (3, 1.5).
				Drop(widgets[i].DropData, 0.6f + 2.5f * (i % 3), 0.6f + i / 3);
				DiagramObject added = Diagram.DiagramObjects[i];
				// Index i matches the i-th widget only because each drop adds exactly one object.
				Assert.Same(((DiagramLibraryElement)widgets[i]).LibraryDiagram.DiagramObjects[0].GetType(), added.GetType());
				Assert.Equal(new PointF(0.5f + 2.5f * (i % 3), 0.5f + i / 3), added.Location);
			}
			Bitmap after = Render();
			// The widgets with frames; the others show only their text (or a blank image), which
			// libgdiplus places in pixels whatever the page unit.
			foreach (string framed in new string[] { "Rectangle", "Button", "Text Area", "Droplist", "List Box" })
			{
				DiagramObject obj = Diagram.DiagramObjects[Array.IndexOf(widgets, _Client.Document.HtmlLibrary.GetLibraryElement(framed))];
				Assert.False(Drawn(before, obj.Rectangle));
				Assert.True(Drawn(after, obj.Rectangle), framed);
			}
			// One Undo removes only the most recent drop.
			UndoRedo(delegate { Assert.Equal(widgets.Length - 1, Diagram.DiagramObjects.Count); });
			Assert.Equal(widgets.Length, Diagram.DiagramObjects.Count);
		}

		[Fact]
		public void MouseMovesAndResizesOnTheGrid()
		{
			RectangularDiagramObject rect = Add("Rectangle", 1, 1);
			// The drag starts inside the rectangle and moves it by (0.3, 0.2), which snaps to
			// (0.25, 0.25); the size stays at the widget's 1.75 by 0.75.
			Drag(1.5f, 1.25f, 1.8f, 1.45f);
			Assert.Equal(new RectangleF(1.25f, 1.25f, 1.75f, 0.75f), (RectangleF)rect.Rectangle);
			UndoRedo(delegate { Assert.Equal(new PointF(1, 1), rect.Location); });

			// (3, 2) is the bottom-right corner after the move, at 1.25 + 1.75 and 1.25 + 0.75.
			// The end point 3.4 snaps to 3.5, giving a width of 2.25, while 2.1 snaps back to 2,
			// so the height stays the same.
			Drag(3, 2, 3.4f, 2.1f);
			Assert.Equal(new RectangleF(1.25f, 1.25f, 2.25f, 0.75f), (RectangleF)rect.Rectangle);
			UndoRedo(delegate { Assert.Equal(new RectangleF(1.25f, 1.25f, 1.75f, 0.75f), (RectangleF)rect.Rectangle); });
			Assert.Equal(2.25f, rect.Rectangle.Width);

			// Shift keeps a corner on its diagonal, as the canvas hands the corner its own freedom.
			ResizeBox corner = rect.ResizeBoxes[ResizeBoxPosition.BottomRight];
			corner.MoveBox(new SizeF(0.5f, 0.5f), corner.AllowedMovementFreedom);
			// The width-to-height ratio must stay 2.25 / 0.75 = 3, to three decimals, after the
			// corner moves by (0.5, 0.5).
			Assert.Equal(3, (2.25f + corner.MovementOffset.Width) / (0.75f + corner.MovementOffset.Height), 3);
		}

		[Fact]
		public void TextBoxTextAndPartOfRichTextAreEditedInPlace()
		{
			TextBox box = (TextBox)Add("Text Field", 1, 1);
			// The press selects the box and the double-click opens its in-place editor;
			// ClearCurrentEditor then writes the editor's text back into the object.
			Mouse("OnMouseDown", 1.5f, 1.1f);
			Call(_Canvas, "OnDoubleClick", EventArgs.Empty);
			Assert.True(_Editor.IsDiagramObjectEditorVisible);
			Assert.Equal(box.TextEditCapabilities, _Client.TextEditCapabilities);
			_Editor.CurrentEditor.Controls[0].Text = "Hello";
			_Editor.ClearCurrentEditor();
			Assert.Equal("Hello", box.Text);
			UndoRedo(delegate { Assert.Equal("", box.Text); });

			RichTextPanel panel = (RichTextPanel)Add("Text Panel", 1, 2);
			Mouse("OnMouseDown", 1.5f, 2.05f);
			Call(_Canvas, "OnDoubleClick", EventArgs.Empty);
			ControlledRichTextBox rtb = (ControlledRichTextBox)_Editor.CurrentEditor;
			Assert.Equal(TextEditCapabilities.Bold, _Client.TextEditCapabilities & TextEditCapabilities.Bold);
			rtb.Text = "Hello world";
			rtb.Select(0, 5);
			_Client.TextEditController.Bold = true;
			_Editor.ClearCurrentEditor();
			// Only "Hello", the first five characters, is bold; the pattern allows a font-size
			// control word before \b0.
			Assert.Matches(@"\\b Hello(\\fs\d+)?\\b0", panel.Rtf);
			UndoRedo(delegate { Assert.DoesNotContain("Hello", panel.Rtf); });

			// Ctrl+V pastes plain text at the caret, its tabs made spaces, and keeps the rest as it was.
			Mouse("OnMouseDown", 1.5f, 2.05f);
			Call(_Canvas, "OnDoubleClick", EventArgs.Empty);
			Clipboard.SetText("a\tb");
			rtb.Select(11, 0);
			Message key = new Message();
			// The plain-text clipboard and the pasted text become "a" followed by five spaces and
			// "b", seven characters in all, so the caret goes from 11 to 18; an empty Message is
			// enough, since only the key data is used.
			rtb.GetType().GetMethod("ProcessCmdKey", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(rtb, new object[] { key, Keys.Control | Keys.V });
			Assert.StartsWith("Hello worlda     b", rtb.Text);
			Assert.Equal(18, rtb.SelectionStart);
			_Editor.ClearCurrentEditor();
			Assert.Matches(@"\\b Hello(\\fs\d+)?\\b0", panel.Rtf);
		}

		[Fact]
		public void AnnotationShowsItsFootnoteNumber()
		{
			RectangularDiagramObject rect = Add("Rectangle", 2, 2);
			Mouse("OnMouseDown", 2.5f, 2.5f);
			Mouse("OnMouseUp", 2.5f, 2.5f);
			Menu("&Object", "Add &Annotation");
			Assert.NotNull(rect.Annotation);
			Mouse("OnMouseDown", 5, 5);
			// A spot just outside the top-left corner of the rectangle at (2, 2), where the
			// footnote number is expected to appear.
			RectangleF corner = new RectangleF(1.93f, 1.93f, 0.02f, 0.02f);
			// Footnotes are switched off first if they are on, so the single toggle that follows
			// is known to turn them on.
			if (_Editor.ShowFootnotes)
				Menu("&Wireframe", "Show &Footnotes");
			Assert.False(Drawn(Render(), corner));
			Menu("&Wireframe", "Show &Footnotes");
			Assert.True(_Editor.ShowFootnotes);
			Assert.True(Drawn(Render(), corner));
			UndoRedo(delegate { Assert.Null(rect.Annotation); Assert.False(Drawn(Render(), corner)); });
			Assert.NotNull(rect.Annotation);
		}

		[Fact]
		public void GroupSelectsTogetherAndUngroups()
		{
			RectangularDiagramObject a = Add("Rectangle", 1, 1);
			RectangularDiagramObject b = Add("Rectangle", 3, 2);
			// The band from (0.5, 0.5) to (5, 3) encloses both rectangles: a covers 1 to 2.75 by 1
			// to 1.75, and b covers 3 to 4.75 by 2 to 2.75.
			Drag(0.5f, 0.5f, 5, 3);
			Assert.Equal(2, _Editor.SelectedObjects.Count);
			Menu("&Object", "&Grouping", "&Group");
			Mouse("OnMouseDown", 6, 6);
			// The press lands on a only, yet b must be selected with it because they are grouped;
			// Undo is checked while the button is still down.
			Mouse("OnMouseDown", 1.5f, 1.5f);
			Assert.True(_Editor.SelectedObjects.Contains(b));
			UndoRedo(delegate { Assert.Null(Diagram.ObjectsToGroupId[a]); });
			Mouse("OnMouseUp", 1.5f, 1.5f);
			Menu("&Object", "&Grouping", "&Ungroup");
			Assert.Null(Diagram.ObjectsToGroupId[b]);
			UndoRedo(delegate { Assert.NotNull(Diagram.ObjectsToGroupId[b]); });
		}

		[Fact]
		public void AlignsLeftAndDistributes()
		{
			RectangularDiagramObject a = Add("Button", 1, 1);
			RectangularDiagramObject b = Add("Button", 2, 2);
			RectangularDiagramObject c = Add("Button", 6, 3);
			// This band reaches only to x 3.5, so c at x 6 stays unselected and only a and b are
			// aligned to the left edge at 1.
			Drag(0.5f, 0.5f, 3.5f, 2.5f);
			Menu("&Object", "Al&ign", "Align &Left");
			Assert.Equal(1f, b.Location.X);
			UndoRedo(delegate { Assert.Equal(2f, b.Location.X); });

			Drag(0.5f, 0.5f, 7.5f, 3.5f);
			Menu("&Object", "&Distribute", "Distribute &Horizontally");
			// With equal widths, the outer buttons stay at 1 and 6 and b goes halfway between
			// them.
			Assert.Equal(new float[] { 1, 3.5f, 6 }, new float[] { a.Location.X, b.Location.X, c.Location.X });
			UndoRedo(delegate { Assert.Equal(1f, b.Location.X); });
		}

		[Fact]
		public void BringsToFront()
		{
			RectangularDiagramObject a = Add("Rectangle", 1, 1);
			Add("Rectangle", 1.5f, 1.5f);
			// The click at (1.2, 1.2) falls outside the second rectangle, which starts at 1.5, so
			// only a is selected; moving a to the front puts it last in DiagramObjects.
			Mouse("OnMouseDown", 1.2f, 1.2f);
			Mouse("OnMouseUp", 1.2f, 1.2f);
			Menu("&Object", "&Order", "Bring to Fron&t");
			Assert.Same(a, Diagram.DiagramObjects[1]);
			UndoRedo(delegate { Assert.Same(a, Diagram.DiagramObjects[0]); });
		}

		[Fact]
		public void CutsAndPastesThroughTheClipboard()
		{
			RectangularDiagramObject a = Add("Rectangle", 1, 1);
			Mouse("OnMouseDown", 1.5f, 1.5f);
			_Client.Cut();
			Assert.Empty(Diagram.DiagramObjects);
			_Client.Paste();
			Assert.Single(Diagram.DiagramObjects);
			Assert.NotSame(a, Diagram.DiagramObjects[0]);
			Assert.Equal(a.Rectangle, Diagram.DiagramObjects[0].Rectangle);
			// After the redo, the two Undo calls take back the paste and then the cut, which
			// brings back the original object itself, not a copy.
			UndoRedo(delegate { Assert.Empty(Diagram.DiagramObjects); });
			_Client.Undo();
			_Client.Undo();
			Assert.Same(a, Diagram.DiagramObjects[0]);
		}

		[Fact]
		public void MasksReferencesAndTemplates()
		{
			DesignDocument doc = _Client.Document;
			Template template = new Template(doc);
			RectangleObject fixedRect = new RectangleObject(doc);
			fixedRect.SetSize(new SizeF(2, 1));
			template.Diagram.DiagramObjects.Add(fixedRect);
			TemplateLibraryElement element = new TemplateLibraryElement(doc);
			element.ContainedTemplate = template;
			doc.TemplateLibrary.AddElement(element);
			Drop(element.DropData, 1, 1);
			// Dropping a template element applies it as the diagram's active template.
			Assert.Same(template, Diagram.ActiveTemplate);

			Reference reference = new Reference(doc);
			reference.Diagram.DiagramObjects.Add(new RectangleObject(doc));
			((RectangleObject)reference.Diagram.DiagramObjects[0]).SetSize(new SizeF(1, 1));
			ReferenceLibraryElement referenceElement = new ReferenceLibraryElement(doc);
			doc.ReferenceLibrary.AddElement(referenceElement);
			referenceElement.ContainedReference = reference;
			Drop(referenceElement.DropData, 3, 3);

			RectangleF templateArea = new RectangleF(0.3f, 0.3f, 0.2f, 0.2f), referenceArea = new RectangleF(3.3f, 3.3f, 0.2f, 0.2f);
			Mouse("OnMouseDown", 6, 6);
			// Both masks are switched on first if they are off, so each toggle afterwards is known
			// to turn its mask off.
			if (!_Editor.MaskReferences)
				Menu("&Wireframe", "Mask &References");
			if (!_Editor.MaskTemplates)
				Menu("&Wireframe", "Mask &Templates");
			Bitmap masked = Render();
			Menu("&Wireframe", "Mask &References");
			Menu("&Wireframe", "Mask &Templates");
			Assert.False(_Editor.MaskReferences || _Editor.MaskTemplates);
			Bitmap plain = Render();
			// The probed areas lie inside the template's and the reference's objects: they are
			// painted when masked and white when plain.
			Assert.True(Drawn(masked, templateArea) && Drawn(masked, referenceArea));
			Assert.False(Drawn(plain, templateArea) || Drawn(plain, referenceArea));
			// The test expects the mask toggles to add no undo steps, so this Undo takes back the
			// reference drop and UndoRedo then checks the template drop.
			_Client.Undo();
			UndoRedo(delegate { Assert.Null(Diagram.ActiveTemplate); });
		}

		[Fact]
		public void CommandsFollowTheSelectionAfterDropSelectAllAndPaste()
		{
			// A dropped widget is selected: Add Annotation applies to it without a click
			RectangularDiagramObject rect = Add("Rectangle", 2, 2);
			Menu("&Object", "Add &Annotation");
			Assert.NotNull(rect.Annotation);

			// Clicks on empty canvas clear the selection; the final Delete leaves one object,
			// which shows that the paste selected only the pasted copy.
			Click(6, 6);
			Menu("&Edit", "Select &All");
			Menu("&Edit", "&Copy");
			Click(6, 6);
			Menu("&Edit", "&Paste");
			Assert.Equal(2, Diagram.DiagramObjects.Count);
			Menu("&Edit", "&Delete");
			Assert.Single(Diagram.DiagramObjects);
		}

		[Fact]
		public void FootnotesFollowMovesLinksAndLabels()
		{
			RectangularDiagramObject a = Add("Rectangle", 1, 1);
			Click(1.5f, 1.5f);
			Menu("&Object", "Add &Annotation");
			Add("Rectangle", 3, 1);
			Click(3.5f, 1.5f);
			// A new link opens the target dialog at once; a page is picked there
			Answer<TargetEditor>(d => Get<ListBox>(d, "PageListBox").SelectedIndex = 0);
			Menu("&Object", "Add &Link");
			AnnLinkListToolbox box = Find<AnnLinkListToolbox>(_Client);
			_Client.BringToFront(box);
			ListView list = Get<ListView>(box, "AnnLinkListView");
			// One row is the annotation of a and one is the link of the second rectangle, whose
			// third column names the target page.
			Assert.Equal(2, list.Items.Count);
			Assert.Equal("Home", list.Items[1].SubItems[2].Text);

			a.Annotation.Label = "Order";
			Assert.Equal("Order", list.Items[0].SubItems[1].Text);

			// The canvas repaints its footnote numbers after a move in the list
			bool repainted = false;
			_Canvas.Invalidated += delegate { repainted = true; };
			list.Items[0].Selected = true;
			Get<Button>(box, "MoveDownButton").PerformClick();
			Assert.Same(a, Diagram.AnnLinkListArray[1]);
			Assert.True(repainted);
		}

		[Fact]
		public void BlankTemplateTakesThePagesTemplateOff()
		{
			DesignDocument doc = _Client.Document;
			TemplateLibraryElement header = new TemplateLibraryElement(doc);
			header.ContainedTemplate = new Template(doc);
			doc.TemplateLibrary.AddElement(header);
			header.Name = "Header";
			Drop(header.DropData, 1, 1);
			// The workspace caption names the template that is currently applied.
			Assert.EndsWith("Applied Template: Header", _Client.ActiveWorkspace.Caption);

			Drop(doc.TemplateLibrary.GetLibraryElement("Blank Template").DropData, 1, 1);
			Assert.EndsWith("Applied Template: None", _Client.ActiveWorkspace.Caption);
			// Dropping the library's Blank Template removes the applied one rather than adding a
			// template of its own.
			Assert.Null(doc.TemplateInUse(header));
		}

		[Fact]
		public void PasteWithNothingCopiedPastesNothing()
		{
			// With the clipboard empty, Paste must add nothing and must not throw.
			Clipboard.Clear();
			_Client.Paste();
			Assert.Empty(Diagram.DiagramObjects);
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
			// The click selects the rectangle so that the border width applies to it, and the
			// press at (5, 5) on empty canvas follows before rendering.
			Click(1.5f, 1.2f);
			_Client.TextEditController.BorderWidth = 3;
			Mouse("OnMouseDown", 5, 5);
			// 3 points at 96 dpi are 4 pixels, along the left edge at x = 1 in.
			Assert.Equal(4, DarkPixels(Render(), new Rectangle(90, 130, 12, 1)));
		}

		[Fact]
		public void BoldAndAlignOnAWrappedLineOfTheFirstParagraphDoNotThrow()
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
			// The caret is moved to the end, and alignment must keep it there while centring the
			// paragraph moves the wrapped line right; Near brings it back to where it was.
			rtb.Select(rtb.TextLength, 0);
			int left = rtb.GetPositionFromCharIndex(19).X;
			_Client.TextEditController.HorizontalAlignment = StringAlignment.Center;
			Assert.Equal(rtb.TextLength, rtb.SelectionStart);
			Assert.True(rtb.GetPositionFromCharIndex(19).X > left);
			_Client.TextEditController.HorizontalAlignment = StringAlignment.Near;
			Assert.Equal(left, rtb.GetPositionFromCharIndex(19).X);
		}

		[Fact]
		public void PlacedReferenceDrawsItsButtonLabel()
		{
			DesignDocument doc = _Client.Document;
			Reference reference = new Reference(doc);
			WidgetButton button = new WidgetButton(doc);
			button.Text = "Send";
			button.SetSize(new SizeF(1, 0.3f));
			reference.Diagram.DiagramObjects.Add(button);
			ReferenceLibraryElement element = new ReferenceLibraryElement(doc);
			doc.ReferenceLibrary.AddElement(element);
			element.ContainedReference = reference;
			Drop(element.DropData, 2, 2);
			// The region from 200 to 280 by 196 to 218 pixels lies inside the 1 by 0.3 in button
			// placed at (2, 2), where the label "Send" is expected to put more than ten dark
			// pixels.
			Assert.True(DarkPixels(Render(), new Rectangle(200, 196, 80, 22)) > 10);
		}
	}
}
