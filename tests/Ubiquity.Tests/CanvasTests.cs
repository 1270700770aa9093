using System;
using System.Collections;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Client.Common.DiagramEditor;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Libraries;
using Xunit;
using Button = Quaratia.Ubiquity.DocumentModel.Objects.Button;
using CheckBox = Quaratia.Ubiquity.DocumentModel.Objects.Checkbox;
using ComboBox = Quaratia.Ubiquity.DocumentModel.Objects.ComboBox;
using ListBox = Quaratia.Ubiquity.DocumentModel.Objects.ListBox;
using RadioButton = Quaratia.Ubiquity.DocumentModel.Objects.RadioButton;
using TextBox = Quaratia.Ubiquity.DocumentModel.Objects.TextBox;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The wireframe canvas on a page of a new document, with its edits committed and kept for
	/// undo the way the wireframe workspace does; the mouse is driven through the canvas control.
	/// </summary>
	public class CanvasTests : IDisposable
	{
		DesignDocument _Doc;
		Form _Form = new Form();
		DiagramEditor _Editor = new DiagramEditor();
		Control _Canvas;
		ArrayList _Undo = new ArrayList();

		public CanvasTests()
		{
			ApplicationFiles.Initialize();
			_Doc = new DesignDocument();
			_Form.Size = new Size(900, 700);
			_Editor.Dock = DockStyle.Fill;
			_Editor.BackColor = Color.White;
			_Editor.TextEditController = new TextEditController();
			_Editor.GridStyle = GridStyle.None;
			_Editor.GridSize = new SizeF(0.25f, 0.25f);
			_Editor.SnapToGrid = true;
			_Editor.ShowFootnotes = false;
			_Editor.DiagramEdit += delegate(object s, DocumentEditEventArgs e) { e.Edit.Commit(); _Undo.Add(e.Edit); };
			_Form.Controls.Add(_Editor);
			_Form.Show();
			_Editor.Diagram = _Doc.Sitemap.RootPage.Diagram;
			_Canvas = _Editor.Controls[_Editor.Controls.Count - 1].Controls[0];
		}

		public void Dispose()
		{
			_Form.Dispose();
		}

		Diagram Diagram { get { return _Editor.Diagram; } }

		void UndoRedo(Action undone)
		{
			DocumentEdit edit = (DocumentEdit)_Undo[_Undo.Count - 1];
			edit.RollBack();
			undone();
			edit.Commit();
		}

		void Call(Control c, string method, EventArgs e)
		{
			typeof(Control).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(c, new object[] { e });
		}

		static Point Px(float x, float y) { return new Point((int)(x * 96), (int)(y * 96)); }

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

		void Drop(IDataObject data, float x, float y)
		{
			Point p = _Canvas.PointToScreen(Px(x, y));
			Call(_Canvas, "OnDragDrop", new DragEventArgs(data, 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.Copy));
		}

		RectangularDiagramObject Add(RectangularDiagramObject obj, float x, float y, float w, float h)
		{
			obj.BorderWidth = 1;
			obj.ResizeBoxes[ResizeBoxPosition.BottomRight].MoveBox(new SizeF(w, h), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
			obj.Resize();
			DiagramLibraryElement element = new DiagramLibraryElement(_Doc);
			element.LibraryDiagram.DiagramObjects.Add(obj);
			Drop(element.DropData, x, y);
			return (RectangularDiagramObject)Diagram.DiagramObjects[Diagram.DiagramObjects.Count - 1];
		}

		Bitmap Render()
		{
			Bitmap bmp = new Bitmap(_Canvas.Width, _Canvas.Height);
			using (Graphics gfx = Graphics.FromImage(bmp))
				Call(_Canvas, "OnPaint", new PaintEventArgs(gfx, new Rectangle(Point.Empty, bmp.Size)));
			return bmp;
		}

		static bool Drawn(Bitmap bmp, RectangleF inches)
		{
			Rectangle r = Rectangle.Round(new RectangleF(inches.X * 96, inches.Y * 96, inches.Width * 96, inches.Height * 96));
			for (int x = r.Left; x <= r.Right; x++)
				for (int y = r.Top; y <= r.Bottom; y++)
					if (bmp.GetPixel(x, y).ToArgb() != Color.White.ToArgb())
						return true;
			return false;
		}

		[Fact]
		public void EachDroppedWidgetIsAddedAtTheDropPointAndDrawn()
		{
			ImageBox image = new ImageBox(_Doc);
			Bitmap picture = new Bitmap(8, 8);
			using (Graphics g = Graphics.FromImage(picture)) g.Clear(Color.Blue);
			image.LoadDisplayedImage(picture, "");
			RichTextPanel panel = new RichTextPanel(_Doc);
			panel.Text = "rich";
			Hyperlink link = new Hyperlink(_Doc);
			link.Text = "link";
			RectangularDiagramObject[] widgets = { image, panel, link, new RectangleObject(_Doc), new Button(_Doc), new TextBox(_Doc),
				new TextArea(_Doc), new ComboBox(_Doc), new ListBox(_Doc), new CheckBox(_Doc), new RadioButton(_Doc) };
			Bitmap before = Render();
			for (int i = 0; i < widgets.Length; i++)
			{
				RectangularDiagramObject added = Add(widgets[i], 1.1f + 2 * (i % 3), 1.1f + i / 3, 1.5f, 0.5f);
				Assert.Equal(widgets[i].GetType(), added.GetType());
				Assert.Equal(new PointF(1 + 2 * (i % 3), 1 + i / 3), added.Location);
			}
			Bitmap after = Render();
			foreach (DiagramObject obj in Diagram.DiagramObjects)
			{
				Assert.False(Drawn(before, obj.Rectangle));
				Assert.True(Drawn(after, obj.Rectangle), obj.GetType().Name);
			}
			UndoRedo(delegate { Assert.Equal(widgets.Length - 1, Diagram.DiagramObjects.Count); });
			Assert.Equal(widgets.Length, Diagram.DiagramObjects.Count);
		}

		[Fact]
		public void MouseMovesAndResizesOnTheGrid()
		{
			RectangularDiagramObject rect = Add(new RectangleObject(_Doc), 1, 1, 1, 0.5f);
			Drag(1.5f, 1.25f, 1.8f, 1.45f);
			Assert.Equal(new RectangleF(1.25f, 1.25f, 1, 0.5f), (RectangleF)rect.Rectangle);
			UndoRedo(delegate { Assert.Equal(new PointF(1, 1), rect.Location); });

			Drag(2.25f, 1.75f, 2.65f, 1.85f);
			Assert.Equal(new RectangleF(1.25f, 1.25f, 1.5f, 0.5f), (RectangleF)rect.Rectangle);
			UndoRedo(delegate { Assert.Equal(new RectangleF(1.25f, 1.25f, 1, 0.5f), (RectangleF)rect.Rectangle); });
			Assert.Equal(new RectangleF(1.25f, 1.25f, 1.5f, 0.5f), (RectangleF)rect.Rectangle);
		}

		[Fact]
		public void TextBoxTextAndPartOfRichTextAreEditedInPlace()
		{
			TextBox box = (TextBox)Add(new TextBox(_Doc), 1, 1, 1.5f, 0.25f);
			Mouse("OnMouseDown", 1.5f, 1.1f);
			Call(_Canvas, "OnDoubleClick", EventArgs.Empty);
			Assert.True(_Editor.IsDiagramObjectEditorVisible);
			_Editor.CurrentEditor.Controls[0].Text = "Hello";
			_Editor.ClearCurrentEditor();
			Assert.Equal("Hello", box.Text);
			UndoRedo(delegate { Assert.Equal("", box.Text); });

			RichTextPanel panel = (RichTextPanel)Add(new RichTextPanel(_Doc), 1, 2, 2, 0.5f);
			Mouse("OnMouseDown", 1.5f, 2.1f);
			Call(_Canvas, "OnDoubleClick", EventArgs.Empty);
			ControlledRichTextBox rtb = (ControlledRichTextBox)_Editor.CurrentEditor;
			Assert.NotEqual(TextEditCapabilities.None, _Editor.TextEditCapabilities & TextEditCapabilities.Bold);
			rtb.Text = "Hello world";
			rtb.Select(0, 5);
			_Editor.TextEditController.Bold = true;
			_Editor.ClearCurrentEditor();
			Assert.Contains("\\b", panel.Rtf);
			Assert.Contains("world", panel.Rtf);
			UndoRedo(delegate { Assert.DoesNotContain("Hello", panel.Rtf); });
		}

		[Fact]
		public void AnnotationShowsItsFootnoteNumber()
		{
			RectangularDiagramObject rect = Add(new RectangleObject(_Doc), 2, 2, 1, 1);
			_Editor.AddAnnotation(rect);
			Assert.NotNull(rect.Annotation);
			Assert.False(Drawn(Render(), new RectangleF(1.96f, 1.96f, 0.02f, 0.02f)));
			_Editor.ShowFootnotes = true;
			Assert.True(Drawn(Render(), new RectangleF(1.96f, 1.96f, 0.02f, 0.02f)));
			UndoRedo(delegate { Assert.Null(rect.Annotation); });
			Assert.NotNull(rect.Annotation);
		}

		[Fact]
		public void GroupSelectsTogetherAndUngroups()
		{
			RectangularDiagramObject a = Add(new RectangleObject(_Doc), 1, 1, 1, 1);
			RectangularDiagramObject b = Add(new RectangleObject(_Doc), 3, 1, 1, 1);
			Drag(0.5f, 0.5f, 4.5f, 2.5f);
			Assert.Equal(2, _Editor.SelectedObjects.Count);
			_Editor.Group();
			Mouse("OnMouseDown", 5, 5);
			Mouse("OnMouseDown", 1.5f, 1.5f);
			Assert.True(_Editor.SelectedObjects.Contains(b));
			UndoRedo(delegate { Assert.Null(Diagram.ObjectsToGroupId[a]); });
			_Editor.UnGroup();
			Assert.Null(Diagram.ObjectsToGroupId[b]);
			UndoRedo(delegate { Assert.NotNull(Diagram.ObjectsToGroupId[b]); });
		}

		[Fact]
		public void AlignsLeftAndDistributes()
		{
			RectangularDiagramObject a = Add(new RectangleObject(_Doc), 1, 1, 1, 0.5f);
			RectangularDiagramObject b = Add(new RectangleObject(_Doc), 2, 2, 1, 0.5f);
			RectangularDiagramObject c = Add(new RectangleObject(_Doc), 6, 3, 1, 0.5f);
			_Editor.SelectObjects(new DiagramObjectCollection(new DiagramObject[] { a, b }));
			_Editor.AlignSelectedObjects(ObjectAlignment.None, ObjectAlignment.Left);
			Assert.Equal(1f, b.Location.X);
			UndoRedo(delegate { Assert.Equal(2f, b.Location.X); });

			_Editor.SelectObjects(new DiagramObjectCollection(new DiagramObject[] { c, a, b }));
			_Editor.DistributeSelectedObjects(ObjectDistribution.Horizontally);
			Assert.Equal(new float[] { 1, 3.5f, 6 }, new float[] { a.Location.X, b.Location.X, c.Location.X });
			UndoRedo(delegate { Assert.Equal(1f, b.Location.X); });
		}

		[Fact]
		public void BringsToFront()
		{
			RectangularDiagramObject a = Add(new RectangleObject(_Doc), 1, 1, 1, 1);
			Add(new RectangleObject(_Doc), 1.5f, 1.5f, 1, 1);
			_Editor.SelectObjects(new DiagramObjectCollection(a));
			_Editor.BringObjectsToFront();
			Assert.Same(a, Diagram.DiagramObjects[1]);
			UndoRedo(delegate { Assert.Same(a, Diagram.DiagramObjects[0]); });
		}

		[Fact]
		public void CutsAndPastesThroughTheClipboard()
		{
			RectangularDiagramObject a = Add(new RectangleObject(_Doc), 1, 1, 1, 1);
			Mouse("OnMouseDown", 1.5f, 1.5f);
			_Editor.Cut();
			Assert.Equal(0, Diagram.DiagramObjects.Count);
			_Editor.Paste();
			Assert.Equal(1, Diagram.DiagramObjects.Count);
			Assert.NotSame(a, Diagram.DiagramObjects[0]);
			Assert.Equal(a.Rectangle, Diagram.DiagramObjects[0].Rectangle);
			UndoRedo(delegate { Assert.Equal(0, Diagram.DiagramObjects.Count); });
			_Undo.RemoveAt(_Undo.Count - 1);
			UndoRedo(delegate { Assert.Equal(2, Diagram.DiagramObjects.Count); });
		}

		[Fact]
		public void MasksReferencesAndTemplates()
		{
			Template template = new Template(_Doc);
			RectangleObject fixedRect = new RectangleObject(_Doc);
			fixedRect.ResizeBoxes[ResizeBoxPosition.BottomRight].MoveBox(new SizeF(2, 1), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
			fixedRect.Resize();
			template.Diagram.DiagramObjects.Add(fixedRect);
			TemplateLibraryElement element = new TemplateLibraryElement(_Doc);
			element.ContainedTemplate = template;
			_Doc.TemplateLibrary.AddElement(element);
			Drop(element.DropData, 1, 1);
			Assert.Same(template, Diagram.ActiveTemplate);

			Reference reference = new Reference(_Doc);
			reference.Diagram.DiagramObjects.Add(new RectangleObject(_Doc));
			((RectangleObject)reference.Diagram.DiagramObjects[0]).SetSize(new SizeF(1, 1));
			Diagram.DiagramObjects.Add(new ReferenceDiagramObject(reference, _Doc));
			((RectangularDiagramObject)Diagram.DiagramObjects[0]).SetSize(new SizeF(1, 1));
			Diagram.DiagramObjects[0].Move(new SizeF(3, 3));

			RectangleF templateArea = new RectangleF(0.3f, 0.3f, 0.2f, 0.2f), referenceArea = new RectangleF(3.3f, 3.3f, 0.2f, 0.2f);
			_Editor.MaskTemplates = _Editor.MaskReferences = true;
			Bitmap masked = Render();
			_Editor.MaskTemplates = _Editor.MaskReferences = false;
			Bitmap plain = Render();
			Assert.True(Drawn(masked, templateArea) && Drawn(masked, referenceArea));
			Assert.False(Drawn(plain, templateArea) || Drawn(plain, referenceArea));
			UndoRedo(delegate { Assert.Null(Diagram.ActiveTemplate); });
		}
	}
}
