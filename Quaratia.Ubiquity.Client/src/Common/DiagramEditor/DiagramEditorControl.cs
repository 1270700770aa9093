using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.Objects;

using Edit = Quaratia.Ubiquity.DocumentModel.Edit;

namespace Quaratia.Ubiquity.Client.Common.DiagramEditor
{
	/// <summary>
	/// The wireframe canvas: draws a Diagram in inches with rulers, selects, moves and resizes its
	/// objects with the mouse, opens their in-place editors and raises every change as a
	/// DocumentEdit for the undo stack.
	/// </summary>
	public class DiagramEditor : Control, IDiagramEditor
	{
		/// <summary>
		/// The drawing surface inside the scrolling panel; scrolling moves it, so world origin is
		/// always its top-left corner.
		/// </summary>
		private class Canvas : Control
		{
			public Canvas()
			{
				SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer, true);
			}
		}

		private enum DragMode { None, Move, Resize, RubberBand }

		private const int _RULER_SIZE = 20;
		private static Pen _GridPen = new Pen(Color.Gainsboro, 0);
		private static Pen _RubberBandPen = new Pen(Color.Gray, 0);
	
		public event DiagramObjectEventHandler DiagramObjectAction;
		public event EventHandler CurrentEditorChanged;
		public event EventHandler DragFinished;
		public event EventHandler SelectionChanged;
		public event EventHandler ReferencesRefreshRequested;
		public event EventHandler TextEditCapabilitiesChanged;
		public event CanvasMouseEventHandler CanvasMouseMove;
		public event EventHandler ActiveTemplateChanged;
		public event DocumentEditEventHandler DiagramEdit;

		private HRuler _HRuler;
		private VRuler _VRuler;
		private Panel _ScrollPanel;
		private Canvas _Canvas;

		private Diagram _Diagram;
		private DiagramObjectCollection _SelectedObjects = new DiagramObjectCollection();
		private Control _CurrentEditor;
		private TextEditController _TextEditController;

		private bool _ShowFootnotes = UbiquityRegistry.ShowFootnotes;
		private bool _MaskReferences = UbiquityRegistry.MaskReferences;
		private bool _MaskTemplates = UbiquityRegistry.MaskTemplates;
		private bool _SnapToGrid = UbiquityRegistry.SnapToGrid;
		private GridStyle _GridStyle = UbiquityRegistry.GridStyle;
		private SizeF _GridSize = UbiquityRegistry.GridSize;

		private DragMode _DragMode = DragMode.None;
		private PointF _DragStart;
		private SizeF _DragOffset;
		private RectangleF _RubberBand;
		private DiagramObject _ResizeObject;
		private ResizeBox _ResizeBox;
		private int _PasteCount;
		private Point _LastMouseDown;
		private static IDataObject _CopiedData;

		public DiagramEditor()
		{
			_Canvas = new Canvas();
			_Canvas.AllowDrop = true;
			_Canvas.Paint += new PaintEventHandler(Canvas_Paint);
			_Canvas.MouseDown += new MouseEventHandler(Canvas_MouseDown);
			_Canvas.MouseMove += new MouseEventHandler(Canvas_MouseMove);
			_Canvas.MouseUp += new MouseEventHandler(Canvas_MouseUp);
			_Canvas.DoubleClick += new EventHandler(Canvas_DoubleClick);
			_Canvas.DragEnter += new DragEventHandler(Canvas_DragOver);
			_Canvas.DragOver += new DragEventHandler(Canvas_DragOver);
			_Canvas.DragDrop += new DragEventHandler(Canvas_DragDrop);
			_Canvas.LocationChanged += new EventHandler(Canvas_LocationChanged);

			_ScrollPanel = new Panel();
			_ScrollPanel.AutoScroll = true;
			_ScrollPanel.Dock = DockStyle.Fill;
			_ScrollPanel.Controls.Add(_Canvas);

			_HRuler = new HRuler();
			_HRuler.Dock = DockStyle.Top;
			_HRuler.Height = _RULER_SIZE;
			_VRuler = new VRuler();
			_VRuler.Dock = DockStyle.Left;
			_VRuler.Width = _RULER_SIZE;
			foreach (Ruler ruler in new Ruler[] { _HRuler, _VRuler })
			{
				ruler.BackColor = SystemColors.Control;
				ruler.AddMarker(1, 0.8f, "0");
				ruler.AddMarker(4, 0.4f);
				ruler.AddMarker(8, 0.2f);
			}

			// The last one added is docked first, so the top ruler spans the corner above the left
			// one.
			Controls.Add(_ScrollPanel);
			Controls.Add(_VRuler);
			Controls.Add(_HRuler);
			UpdateCanvasSize();
		}

		#region Properties

		public Diagram Diagram
		{
			get { return _Diagram; }
			set
			{
				ClearCurrentEditor();
				if (_Diagram != null)
				{
					_Diagram.AnnLinkListUpdated -= new EventHandler(Diagram_AnnLinkListUpdated);
					_Diagram.ContainingDocument.AnnotationLabelChanged -= new AnnotationEventHandler(Document_AnnotationLabelChanged);
				}
				_Diagram = value;
				_SelectedObjects = new DiagramObjectCollection();
				if (_Diagram != null)
				{
					_Diagram.ShowFootnotes = _ShowFootnotes;
					_Diagram.AnnLinkListUpdated += new EventHandler(Diagram_AnnLinkListUpdated);
					_Diagram.ContainingDocument.AnnotationLabelChanged += new AnnotationEventHandler(Document_AnnotationLabelChanged);
				}
				UpdateCanvasSize();
				_Canvas.Invalidate();
				OnSelectionChanged(EventArgs.Empty);
			}
		}

		/// <summary>
		/// The footnote numbers follow the list's order, so a reordered list repaints the canvas.
		/// </summary>
		private void Diagram_AnnLinkListUpdated(object sender, EventArgs e)
		{
			_Canvas.Invalidate();
		}

		/// <summary>
		/// The footnote list shows each annotation's label, so a new label refreshes it.
		/// </summary>
		private void Document_AnnotationLabelChanged(object sender, AnnotationEventArgs e)
		{
			_Diagram.UpdateAnnLinkList();
		}

		public bool ShowFootnotes
		{
			get { return _ShowFootnotes; }
			set
			{
				_ShowFootnotes = value;
				UbiquityRegistry.ShowFootnotes = value;
				if (_Diagram != null)
					_Diagram.ShowFootnotes = value;
				_Canvas.Invalidate();
			}
		}

		public bool MaskReferences
		{
			get { return _MaskReferences; }
			set { _MaskReferences = value; UbiquityRegistry.MaskReferences = value; _Canvas.Invalidate(); }
		}

		public bool MaskTemplates
		{
			get { return _MaskTemplates; }
			set { _MaskTemplates = value; UbiquityRegistry.MaskTemplates = value; _Canvas.Invalidate(); }
		}

		public bool SnapToGrid
		{
			get { return _SnapToGrid; }
			set { _SnapToGrid = value; UbiquityRegistry.SnapToGrid = value; }
		}

		public GridStyle GridStyle
		{
			get { return _GridStyle; }
			set { _GridStyle = value; UbiquityRegistry.GridStyle = value; _Canvas.Invalidate(); }
		}

		public SizeF GridSize
		{
			get { return _GridSize; }
			set { _GridSize = value; UbiquityRegistry.GridSize = value; _Canvas.Invalidate(); }
		}

		/// <summary>
		/// The workspace turns the controller's format changes into edits of the selected objects,
		/// so the canvas repaints on each of them.
		/// </summary>
		public TextEditController TextEditController
		{
			get { return _TextEditController; }
			set
			{
				_TextEditController = value;
				EventHandler repaint = new EventHandler(Controller_FormatChanged);
				value.FontFamilyNameChanged += repaint;
				value.FontSizeChanged += repaint;
				value.BoldChanged += repaint;
				value.ItalicChanged += repaint;
				value.UnderlineChanged += repaint;
				value.FontColorChanged += repaint;
				value.FillColorChanged += repaint;
				value.VerticalAlignmentChanged += repaint;
				value.HorizontalAlignmentChanged += repaint;
				value.BorderColorChanged += repaint;
				value.BorderWidthChanged += repaint;
			}
		}

		private void Controller_FormatChanged(object sender, EventArgs e)
		{
			_Canvas.Invalidate();
		}

		/// <summary>
		/// What the open in-place editor can format; nothing when no editor is open.
		/// </summary>
		public TextEditCapabilities TextEditCapabilities
		{
			get
			{
				IControlledEditor editor = _CurrentEditor as IControlledEditor;
				return (editor == null) ? TextEditCapabilities.None : editor.Capabilities;
			}
		}

		public DiagramObjectCollection SelectedObjects
		{
			get { return _SelectedObjects; }
		}

		public Control CurrentEditor
		{
			get { return _CurrentEditor; }
		}

		public bool IsDiagramObjectEditorVisible
		{
			get { return _CurrentEditor != null && _CurrentEditor.Visible; }
		}

		#endregion

		#region IDiagramEditor

		/// <summary>
		/// World units are inches with the origin at the canvas corner; scrolling moves the canvas,
		/// so no world transform is needed.
		/// </summary>
		public void ApplyCurrentTransform(Graphics gfx)
		{
			gfx.PageUnit = GraphicsUnit.Inch;
			gfx.PageScale = 1f;
		}

		/// <summary>
		/// Hands the edit to the DiagramEdit handlers, which commit it and record it for undo; with
		/// no handler it is committed here.
		/// </summary>
		public void ApplyEdit(DocumentEdit edit)
		{
			edit.Committed += new EventHandler(Edit_Done);
			edit.RolledBack += new EventHandler(Edit_Done);
			if (DiagramEdit != null)
				DiagramEdit(this, new DocumentEditEventArgs(edit));
			else
				edit.Commit();
		}

		private void Edit_Done(object sender, EventArgs e)
		{
			Edit.DiagramEdit edit = sender as Edit.DiagramEdit;
			if (_Diagram != null)
			{
				// Objects an undo or delete took off the diagram leave the selection.
				DiagramObjectCollection gone = new DiagramObjectCollection();
				foreach (DiagramObject obj in _SelectedObjects)
					if (!_Diagram.DiagramObjects.Contains(obj))
						gone.Add(obj);
				_SelectedObjects.RemoveRange(gone);
				_Diagram.UpdateAnnLinkList();
			}
			UpdateCanvasSize();
			_Canvas.Invalidate();
			if (edit != null && edit.Action == DiagramEditAction.SetTemplate && ActiveTemplateChanged != null)
				ActiveTemplateChanged(this, EventArgs.Empty);
			if (edit != null && ContainsReference(edit.Objects) && ReferencesRefreshRequested != null)
				ReferencesRefreshRequested(this, EventArgs.Empty);
			OnSelectionChanged(EventArgs.Empty);
		}

		private static bool ContainsReference(DiagramObjectCollection objs)
		{
			foreach (DiagramObject obj in objs)
				if (obj is ReferenceDiagramObject)
					return true;
			return false;
		}

		private Edit.DiagramEdit NewEdit(DiagramEditAction action, DiagramObjectCollection objs)
		{
			return new Edit.DiagramEdit(action, _Diagram, objs);
		}

		#endregion

		#region Drawing

		private void Canvas_Paint(object sender, PaintEventArgs e)
		{
			Graphics gfx = e.Graphics;
			gfx.Clear(BackColor);
			if (_Diagram == null)
				return;
			ApplyCurrentTransform(gfx);
			gfx.SmoothingMode = SmoothingMode.None;

			DrawGrid(gfx);

			// The diagram draws its template, its objects and the footnote numbers through their own
			// Render; an object being resized is drawn again at its new size.
			DiagramRenderingContext ctx = new DiagramRenderingContext(gfx, DiagramRenderType.Graphics, _MaskTemplates, _MaskReferences);
			_Diagram.Render(ctx);
			if (_DragMode == DragMode.Resize)
				_ResizeObject.RenderMove(ctx);

			foreach (DiagramObject obj in _SelectedObjects)
			{
				if (_DragMode == DragMode.Resize && obj == _ResizeObject)
					obj.DrawMoveSelectionBorder(gfx);
				else
					obj.DrawSelectionBorder(gfx);
			}

			if (_DragMode == DragMode.Move && !_DragOffset.IsEmpty)
			{
				// The moved objects are previewed as dotted outlines at their new place.
				foreach (DiagramObject obj in _SelectedObjects)
				{
					RectangleF r = (RectangleF)obj.Rectangle;
					r.Offset(_DragOffset.Width, _DragOffset.Height);
					gfx.DrawRectangle(_RubberBandPen, r.X, r.Y, r.Width, r.Height);
				}
			}
			else if (_DragMode == DragMode.RubberBand)
				gfx.DrawRectangle(_RubberBandPen, _RubberBand.X, _RubberBand.Y, _RubberBand.Width, _RubberBand.Height);
		}

		private void DrawGrid(Graphics gfx)
		{
			if (_GridStyle != GridStyle.Dots && _GridStyle != GridStyle.Lines)
				return;
			if (_GridSize.Width <= 0 || _GridSize.Height <= 0)
				return;
			SizeF area = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, _Canvas.ClientSize, gfx);
			if (_GridStyle == GridStyle.Lines)
			{
				for (float x = 0; x < area.Width; x += _GridSize.Width)
					gfx.DrawLine(_GridPen, x, 0, x, area.Height);
				for (float y = 0; y < area.Height; y += _GridSize.Height)
					gfx.DrawLine(_GridPen, 0, y, area.Width, y);
			}
			else
			{
				SizeF dot = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, new SizeF(1, 1), gfx);
				for (float x = 0; x < area.Width; x += _GridSize.Width)
					for (float y = 0; y < area.Height; y += _GridSize.Height)
						gfx.FillRectangle(Brushes.DarkGray, x, y, dot.Width, dot.Height);
			}
		}

		/// <summary>
		/// The canvas covers a letter page at least, and grows to hold every object with an inch
		/// to spare.
		/// </summary>
		private void UpdateCanvasSize()
		{
			SizeF inches = new SizeF(8.5f, 11f);
			if (_Diagram != null && _Diagram.DiagramObjects.Count > 0)
			{
				RectangleF bounds = _Diagram.DiagramObjects.BoundingRectangle;
				inches.Width = System.Math.Max(inches.Width, bounds.Right + 1);
				inches.Height = System.Math.Max(inches.Height, bounds.Bottom + 1);
			}
			Graphics gfx = _Canvas.CreateGraphics();
			_Canvas.Size = new Size((int)(inches.Width * gfx.DpiX), (int)(inches.Height * gfx.DpiY));
			gfx.Dispose();
		}

		private void Canvas_LocationChanged(object sender, EventArgs e)
		{
			_HRuler.SetCanvasPosition(new PointF(-_Canvas.Left, 0));
			_VRuler.SetCanvasPosition(new PointF(0, -_Canvas.Top));
		}

		protected override void OnLayout(LayoutEventArgs e)
		{
			base.OnLayout(e);
			// The top ruler starts above the left ruler, so its zero is moved right by that width;
			// the ruler applies its start position twice (once more through the canvas position).
			Graphics gfx = _HRuler.CreateGraphics();
			_HRuler.StartPosition = -_VRuler.Width / 2 / gfx.DpiX;
			gfx.Dispose();
		}

		#endregion

		#region Mouse

		private PointF ToWorld(Point p)
		{
			Graphics gfx = _Canvas.CreateGraphics();
			ApplyCurrentTransform(gfx);
			PointF world = DrawingFunctions.TransformPoint(CoordinateSpace.World, CoordinateSpace.Device, p, gfx);
			gfx.Dispose();
			return world;
		}

		private float Snap(float value, float grid)
		{
			if (!_SnapToGrid || grid <= 0)
				return value;
			return (float)System.Math.Round(value / grid) * grid;
		}

		/// <summary>
		/// The objects that select together with obj: its outermost group, or itself alone.
		/// </summary>
		private DiagramObjectCollection GetSelectionUnit(DiagramObject obj)
		{
			ArrayList groups = _Diagram.ObjectsToGroupId[obj] as ArrayList;
			if (groups != null)
			{
				DiagramObjectCollection members = _Diagram.GroupIdToObjects[groups[groups.Count - 1]] as DiagramObjectCollection;
				if (members != null)
					return (DiagramObjectCollection)members.Clone();
			}
			return new DiagramObjectCollection(obj);
		}

		private void Canvas_MouseDown(object sender, MouseEventArgs e)
		{
			_Canvas.Focus();
			if (_Diagram == null)
				return;
			ClearCurrentEditor();

			_LastMouseDown = e.Location;
			PointF p = ToWorld(e.Location);
			DiagramObject hit = _Diagram.DiagramObjects.GetTopObjectAtPoint(p);
			bool adding = (ModifierKeys & (Keys.Shift | Keys.Control)) != 0;

			if (e.Button == MouseButtons.Left)
			{
				DiagramObject boxObject;
				ResizeBox box;
				Graphics gfx = _Canvas.CreateGraphics();
				ApplyCurrentTransform(gfx);
				_Diagram.DiagramObjects.GetResizeBoxAt(p, gfx, out boxObject, out box);
				gfx.Dispose();

				if (box != null && box.AllowUserMove && _SelectedObjects.Contains(boxObject) && !adding)
				{
					_DragMode = DragMode.Resize;
					_ResizeObject = boxObject;
					_ResizeBox = box;
				}
				else if (hit != null)
				{
					DiagramObjectCollection unit = GetSelectionUnit(hit);
					if (adding && _SelectedObjects.Contains(hit))
						_SelectedObjects.RemoveRange(unit);
					else
					{
						if (!adding && !_SelectedObjects.Contains(hit))
							_SelectedObjects = new DiagramObjectCollection();
						foreach (DiagramObject obj in unit)
							if (!_SelectedObjects.Contains(obj))
								_SelectedObjects.Add(obj);
						_DragMode = DragMode.Move;
					}
					OnSelectionChanged(EventArgs.Empty);
				}
				else
				{
					if (!adding)
						_SelectedObjects = new DiagramObjectCollection();
					_DragMode = DragMode.RubberBand;
					_RubberBand = new RectangleF(p, SizeF.Empty);
					OnSelectionChanged(EventArgs.Empty);
				}
				_DragStart = p;
				_DragOffset = SizeF.Empty;
				_Canvas.Capture = true;
				_Canvas.Invalidate();
				OnDiagramObjectAction(new DiagramObjectEventArgs(hit, e.Location, e.Button, MouseAction.Down));
			}
			else if (e.Button == MouseButtons.Right && hit != null && !_SelectedObjects.Contains(hit))
			{
				_SelectedObjects = GetSelectionUnit(hit);
				_Canvas.Invalidate();
				OnSelectionChanged(EventArgs.Empty);
			}
		}

		private void Canvas_MouseMove(object sender, MouseEventArgs e)
		{
			PointF p = ToWorld(e.Location);
			if (CanvasMouseMove != null)
				CanvasMouseMove(this, new CanvasMouseEventArgs(p));
			_HRuler.MouseOver(p);
			_VRuler.MouseOver(p);

			SizeF offset = new SizeF(p.X - _DragStart.X, p.Y - _DragStart.Y);
			switch (_DragMode)
			{
				case DragMode.Move:
					// The selection's top-left corner lands on the grid.
					RectangleF bounds = _SelectedObjects.BoundingRectangle;
					_DragOffset = new SizeF(
						Snap(bounds.Left + offset.Width, _GridSize.Width) - bounds.Left,
						Snap(bounds.Top + offset.Height, _GridSize.Height) - bounds.Top);
					break;
				case DragMode.Resize:
					// The dragged handle lands on the grid; Shift keeps the corner handles on their
					// diagonal.
					PointF at = new PointF(_ResizeObject.Location.X + _ResizeBox.Offset.Width, _ResizeObject.Location.Y + _ResizeBox.Offset.Height);
					_DragOffset = new SizeF(
						Snap(at.X + offset.Width, _GridSize.Width) - at.X,
						Snap(at.Y + offset.Height, _GridSize.Height) - at.Y);
					ResizeBoxMovementFreedom freedom = _ResizeBox.AllowedMovementFreedom;
					if ((ModifierKeys & Keys.Shift) == 0)
						freedom &= ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown;
					_ResizeBox.MoveBox(_DragOffset, freedom);
					break;
				case DragMode.RubberBand:
					_RubberBand = RectangleF.FromLTRB(System.Math.Min(p.X, _DragStart.X), System.Math.Min(p.Y, _DragStart.Y),
						System.Math.Max(p.X, _DragStart.X), System.Math.Max(p.Y, _DragStart.Y));
					break;
				default:
					return;
			}
			_Canvas.Invalidate();
		}

		private void Canvas_MouseUp(object sender, MouseEventArgs e)
		{
			_Canvas.Capture = false;
			if (_Diagram == null)
				return;
			DragMode mode = _DragMode;
			_DragMode = DragMode.None;

			if (mode == DragMode.Move && !_DragOffset.IsEmpty)
			{
				Edit.DiagramEdit edit = NewEdit(DiagramEditAction.Move, _SelectedObjects);
				edit.MovementOffset = _DragOffset;
				ApplyEdit(edit);
			}
			else if (mode == DragMode.Resize)
			{
				if (_DragOffset.IsEmpty)
					foreach (ResizeBox box in _ResizeObject.ResizeBoxes)
						box.MovementOffset = SizeF.Empty;
				else
					ApplyEdit(NewEdit(DiagramEditAction.Resize, new DiagramObjectCollection(_ResizeObject)));
			}
			else if (mode == DragMode.RubberBand)
			{
				foreach (DiagramObject obj in _Diagram.DiagramObjects.SelectContainedObjects(_RubberBand))
					foreach (DiagramObject member in GetSelectionUnit(obj))
						if (!_SelectedObjects.Contains(member))
							_SelectedObjects.Add(member);
				OnSelectionChanged(EventArgs.Empty);
			}
			_DragOffset = SizeF.Empty;
			_ResizeObject = null;
			_Canvas.Invalidate();

			if (mode != DragMode.None && DragFinished != null)
				DragFinished(this, EventArgs.Empty);
			// Raised after every click or drag so the selection's commands follow it; a right
			// button gets the screen point for its context menu.
			DiagramObject hit = _Diagram.DiagramObjects.GetTopObjectAtPoint(ToWorld(e.Location));
			Point at = (e.Button == MouseButtons.Right) ? _Canvas.PointToScreen(e.Location) : e.Location;
			OnDiagramObjectAction(new DiagramObjectEventArgs(hit, at, e.Button, MouseAction.Up));
		}

		private void Canvas_DoubleClick(object sender, EventArgs e)
		{
			if (_Diagram == null)
				return;
			Point at = _LastMouseDown;
			DiagramObject hit = _Diagram.DiagramObjects.GetTopObjectAtPoint(ToWorld(at));
			if (hit != null)
			{
				OnDiagramObjectAction(new DiagramObjectEventArgs(hit, at, MouseButtons.Left, MouseAction.DoubleClick));
				OpenEditor(hit);
			}
		}

		#endregion

		#region In-place editing

		/// <summary>
		/// Opens the object's own editor: in place over the canvas, or as a dialog. An in-place
		/// editor saves itself back through ApplyEdit when it is hidden.
		/// </summary>
		private void OpenEditor(DiagramObject obj)
		{
			IEditableObject editable = obj as IEditableObject;
			if (editable == null || !editable.CanEdit)
				return;
			ClearCurrentEditor();

			EditMode mode;
			object editor = editable.GetEditor(this, out mode);
			if (mode == EditMode.InPlace)
			{
				Control c = (Control)editor;
				// The shared text panel saves only after it has been shown, so it is shown afresh.
				if (c is Panel)
					c.Visible = false;
				_CurrentEditor = c;
				IControlledEditor controlled = c as IControlledEditor;
				if (controlled != null)
				{
					controlled.Controller = _TextEditController;
					controlled.CapabilitiesChanged += new EventHandler(Editor_CapabilitiesChanged);
				}
				_Canvas.Controls.Add(c);
				c.Visible = true;
				c.BringToFront();
				c.Focus();
				OnCurrentEditorChanged(EventArgs.Empty);
			}
			else if (editor is Form)
				((Form)editor).ShowDialog(this);
			else if (editor is CommonDialog)
				((CommonDialog)editor).ShowDialog();
		}

		private void Editor_CapabilitiesChanged(object sender, EventArgs e)
		{
			if (TextEditCapabilitiesChanged != null)
				TextEditCapabilitiesChanged(this, EventArgs.Empty);
		}

		/// <summary>
		/// Closes the open in-place editor; hiding it makes the object save its changes.
		/// </summary>
		public void ClearCurrentEditor()
		{
			if (_CurrentEditor == null)
				return;
			Control c = _CurrentEditor;
			_CurrentEditor = null;
			// The controller lets go first, so the editor's own measuring while it saves does not
			// reach the controller, and through it the workspace, as a format change.
			IControlledEditor controlled = c as IControlledEditor;
			if (controlled != null)
			{
				controlled.CapabilitiesChanged -= new EventHandler(Editor_CapabilitiesChanged);
				controlled.Controller = null;
			}
			c.Visible = false;
			_Canvas.Controls.Remove(c);
			OnCurrentEditorChanged(EventArgs.Empty);
			_Canvas.Invalidate();
		}

		private void OnCurrentEditorChanged(EventArgs e)
		{
			if (CurrentEditorChanged != null)
				CurrentEditorChanged(this, e);
			if (TextEditCapabilitiesChanged != null)
				TextEditCapabilitiesChanged(this, e);
		}

		#endregion

		#region Selection

		private void OnSelectionChanged(EventArgs e)
		{
			if (SelectionChanged != null)
				SelectionChanged(this, e);
		}

		private void OnDiagramObjectAction(DiagramObjectEventArgs e)
		{
			if (DiagramObjectAction != null)
				DiagramObjectAction(this, e);
		}

		public void SelectObjects(DiagramObjectCollection objs)
		{
			_SelectedObjects = (DiagramObjectCollection)objs.Clone();
			_Canvas.Invalidate();
			OnSelectionChanged(EventArgs.Empty);
		}

		public void SelectAll()
		{
			if (_Diagram != null)
				SelectObjects(_Diagram.DiagramObjects);
		}

		#endregion

		#region Commands

		private void ApplyToSelection(DiagramEditAction action)
		{
			if (_Diagram != null && _SelectedObjects.Count > 0)
				ApplyEdit(NewEdit(action, _SelectedObjects));
		}

		private void ApplyToObject(DiagramEditAction action, DiagramObject obj)
		{
			if (_Diagram != null && obj != null)
				ApplyEdit(NewEdit(action, new DiagramObjectCollection(obj)));
		}

		public void DeleteSelectedObjects()
		{
			ApplyToSelection(DiagramEditAction.Delete);
			SelectObjects(new DiagramObjectCollection());
		}

		public void AddAnnotation(DiagramObject obj) { ApplyToObject(DiagramEditAction.AddAnnotation, obj); }
		public void RemoveAnnotation(DiagramObject obj) { ApplyToObject(DiagramEditAction.RemoveAnnotation, obj); }
		public void AddLink(DiagramObject obj) { ApplyToObject(DiagramEditAction.AddLink, obj); }
		public void RemoveLink(DiagramObject obj) { ApplyToObject(DiagramEditAction.RemoveLink, obj); }

		public void BringObjectsToFront() { ApplyToSelection(DiagramEditAction.BringToFront); }
		public void SendObjectsToBack() { ApplyToSelection(DiagramEditAction.SendToBack); }
		public void BringForward() { ApplyToSelection(DiagramEditAction.BringForward); }
		public void SendBackward() { ApplyToSelection(DiagramEditAction.SendBackward); }
		public void Group() { ApplyToSelection(DiagramEditAction.Group); }
		public void UnGroup() { ApplyToSelection(DiagramEditAction.Ungroup); }

		/// <summary>
		/// Moves every selected object to the left, centre or right (top, middle or bottom) of the
		/// selection's bounds, all in one undoable edit.
		/// </summary>
		public void AlignSelectedObjects(ObjectAlignment vertical, ObjectAlignment horizontal)
		{
			if (_Diagram == null || _SelectedObjects.Count < 2)
				return;
			RectangleF bounds = _SelectedObjects.BoundingRectangle;
			ArrayList edits = new ArrayList();
			foreach (DiagramObject obj in _SelectedObjects)
			{
				RectangleF r = (RectangleF)obj.Rectangle;
				SizeF offset = new SizeF(
					AlignOffset(horizontal, r.Left, r.Right, bounds.Left, bounds.Right),
					AlignOffset(vertical, r.Top, r.Bottom, bounds.Top, bounds.Bottom));
				if (!offset.IsEmpty)
					edits.Add(MoveEdit(obj, offset));
			}
			ApplyEdits(edits);
		}

		private static float AlignOffset(ObjectAlignment align, float near, float far, float boundsNear, float boundsFar)
		{
			switch (align)
			{
				case ObjectAlignment.Left:
				case ObjectAlignment.Top:
					return boundsNear - near;
				case ObjectAlignment.Right:
				case ObjectAlignment.Bottom:
					return boundsFar - far;
				case ObjectAlignment.Middle:
					return (boundsNear + boundsFar - near - far) / 2;
				default:
					return 0;
			}
		}

		/// <summary>
		/// Keeps the first and last objects (in order along the axis) in place and spaces the
		/// others so the gaps between neighbours are equal.
		/// </summary>
		public void DistributeSelectedObjects(ObjectDistribution distribution)
		{
			if (_Diagram == null || _SelectedObjects.Count < 3)
				return;
			bool horizontal = distribution == ObjectDistribution.Horizontally;
			DiagramObject[] objs = new DiagramObject[_SelectedObjects.Count];
			float[] starts = new float[objs.Length];
			float total = 0;
			for (int i = 0; i < objs.Length; i++)
			{
				objs[i] = _SelectedObjects[i];
				RectangleF r = (RectangleF)objs[i].Rectangle;
				starts[i] = horizontal ? r.Left : r.Top;
				total += horizontal ? r.Width : r.Height;
			}
			Array.Sort(starts, objs);
			RectangleF bounds = _SelectedObjects.BoundingRectangle;
			float span = horizontal ? bounds.Width : bounds.Height;
			float gap = (span - total) / (objs.Length - 1);

			ArrayList edits = new ArrayList();
			float next = starts[0];
			foreach (DiagramObject obj in objs)
			{
				RectangleF r = (RectangleF)obj.Rectangle;
				float delta = next - (horizontal ? r.Left : r.Top);
				if (delta != 0)
					edits.Add(MoveEdit(obj, horizontal ? new SizeF(delta, 0) : new SizeF(0, delta)));
				next += (horizontal ? r.Width : r.Height) + gap;
			}
			ApplyEdits(edits);
		}

		private Edit.DiagramEdit MoveEdit(DiagramObject obj, SizeF offset)
		{
			Edit.DiagramEdit edit = NewEdit(DiagramEditAction.Move, new DiagramObjectCollection(obj));
			edit.MovementOffset = offset;
			return edit;
		}

		private void ApplyEdits(ArrayList edits)
		{
			if (edits.Count > 0)
				ApplyEdit(new CompositeEdit((DocumentEdit[])edits.ToArray(typeof(DocumentEdit))));
		}

		#endregion

		#region Clipboard and dropping

		public void Copy()
		{
			if (_Diagram == null || _SelectedObjects.Count == 0)
				return;
			Diagram clip = new Diagram(false, _Diagram.ContainingDocument, _SelectedObjects.DeepCopy(_Diagram.ContainingDocument));
			_CopiedData = clip.GetDataObject();
			Clipboard.SetDataObject(_CopiedData);
			_PasteCount = 1;
		}

		public void Cut()
		{
			Copy();
			_PasteCount = 0;
			DeleteSelectedObjects();
		}

		/// <summary>
		/// Pastes the clipboard's objects, each paste after a copy one grid step further from the
		/// originals.
		/// </summary>
		public void Paste()
		{
			if (_Diagram == null)
				return;
			DiagramObjectCollection clip = null;
			try
			{
				// Mono's clipboard gives no data object when nothing was copied.
				IDataObject data = Clipboard.GetDataObject();
				if (data != null)
					clip = data.GetData(typeof(DiagramObjectCollection)) as DiagramObjectCollection;
			}
			catch (System.Runtime.Serialization.SerializationException)
			{
				// Mono's clipboard hands over only serializable data, so objects copied in this
				// process are read from the data kept at the copy, if this editor made one.
				if (_CopiedData != null)
					clip = _CopiedData.GetData(typeof(DiagramObjectCollection)) as DiagramObjectCollection;
			}
			if (clip == null)
				return;
			SizeF offset = new SizeF(_GridSize.Width * _PasteCount, _GridSize.Height * _PasteCount);
			_PasteCount++;
			AddObjects(clip, offset);
		}

		private void AddObjects(DiagramObjectCollection source, SizeF offset)
		{
			DiagramObjectCollection objs = source.DeepCopy(_Diagram.ContainingDocument);
			Edit.DiagramEdit edit = NewEdit(DiagramEditAction.Add, objs);
			edit.MovementOffset = offset;
			ApplyEdit(edit);
			SelectObjects(objs);
		}

		private void Canvas_DragOver(object sender, DragEventArgs e)
		{
			bool accepted = _Diagram != null && (e.Data.GetDataPresent(typeof(DiagramObjectCollection)) ||
				e.Data.GetDataPresent(typeof(Template)) && _Diagram.AllowTemplates);
			e.Effect = accepted ? DragDropEffects.Copy : DragDropEffects.None;
		}

		/// <summary>
		/// A dropped gallery widget or reference becomes new objects with their top-left corner at
		/// the drop point; a dropped template becomes the page's active template.
		/// </summary>
		private void Canvas_DragDrop(object sender, DragEventArgs e)
		{
			if (_Diagram == null)
				return;
			Template template = e.Data.GetData(typeof(Template)) as Template;
			if (template != null && _Diagram.AllowTemplates)
			{
				Edit.DiagramEdit edit = NewEdit(DiagramEditAction.SetTemplate, new DiagramObjectCollection());
				edit.ActiveTemplate = template;
				ApplyEdit(edit);
				return;
			}
			DiagramObjectCollection source = e.Data.GetData(typeof(DiagramObjectCollection)) as DiagramObjectCollection;
			if (source == null || source.Count == 0)
				return;
			PointF p = ToWorld(_Canvas.PointToClient(new Point(e.X, e.Y)));
			RectangleF bounds = source.BoundingRectangle;
			AddObjects(source, new SizeF(Snap(p.X, _GridSize.Width) - bounds.Left, Snap(p.Y, _GridSize.Height) - bounds.Top));
		}

		#endregion
	}
}
