namespace Quaratia.Ubiquity.DocumentModel
{
    using System;
    using System.Collections;
    using System.Globalization;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using Quaratia.Ubiquity;
    using Quaratia.Ubiquity.Drawing;
    using Quaratia.Ubiquity.Collections;
    using Quaratia.Ubiquity.DocumentModel.Saving;
    using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
    using Quaratia.Ubiquity.DocumentModel.Objects;

    /// <summary>
    /// Base for every shape on a diagram. World coordinates are inches: GetBaseStyles writes
    /// Rectangle values with an in unit, and GetWorldBorderSize divides point widths by 72.
    /// </summary>
    public abstract class DiagramObject : PersistableObject
    {
        #region Constants

        protected const string _DEFAULT_FONT_NAME = "Arial";
        protected const float _DEFAULT_FONT_SIZE = 10f;
        public const float MIN_HEIGHT_WIDTH = 1f/24f;
        private const int _TRANSPARENT_ARGB = 16777215;

        #endregion

        #region Static members

        protected static Color _DEFAULT_FONT_COLOR = Color.Black;
        private static PointF[] _NO_CONNECTION_POINTS = null;
        private static Pen _SelectBorderPen = new Pen(Color.DimGray, 0f);
        private static Pen _HairlinePen = new Pen(Color.Black, 0f);
        private static Brush _AllowMoveDragRectangleBrush = new SolidBrush(Color.White);
        private static Brush _NoMoveDragRectangleBrush = new SolidBrush(Color.DarkGray);
        /// <summary>
        /// Handle size in device units. It is converted to world units each time the handles are
        /// laid out.
        /// </summary>
        private static SizeF _DragRectangleSize = new SizeF(8f, 8f);

        #endregion

        #region Events

        private EventHandler _Moved;
        /// <summary>
        /// Subscriptions change under a lock on this instance. Every event below follows the same
        /// pattern.
        /// </summary>
        public event EventHandler Moved
        {
            add
            {
                lock(this)
                {
                    _Moved += value;
                }
            }
            remove
            {
                lock(this)
                {
                    _Moved -= value;
                }
            }
        }

        private EventHandler _Resized;
        public event EventHandler Resized
        {
            add
            {
                lock(this)
                {
                    _Resized += value;
                }
            }
            remove
            {
                lock(this)
                {
                    _Resized -= value;
                }
            }
        }

        private EventHandler _LocationChanged;
        public event EventHandler LocationChanged
        {
            add
            {
                lock(this)
                {
                    _LocationChanged += value;
                }
            }
            remove
            {
                lock(this)
                {
                    _LocationChanged -= value;
                }
            }
        }

        private EventHandler _ContainerChanged;
        public event EventHandler ContainerChanged
        {
            add
            {
                lock(this)
                {
                    _ContainerChanged += value;
                }
            }
            remove
            {
                lock(this)
                {
                    _ContainerChanged -= value;
                }
            }
        }



        private EventHandler _FirstTargetChanged;
        public event EventHandler FirstTargetChanged
        {
            add
            {
                lock (this)
                {
                    _FirstTargetChanged += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _FirstTargetChanged -= value;
                }
            }
        }

        private EventHandler _TextEditControllerChanged;
        public event EventHandler TextEditControllerChanged
        {
            add
            {
                lock (this)
                {
                    _TextEditControllerChanged += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _TextEditControllerChanged -= value;
                }
            }
        }

        // This event is triggered when a property that affects the rendering of
        // an object is changed.
        private EventHandler _ControlledPropertyChanged;
        public event EventHandler ControlledPropertyChanged
        {
            add
            {
                lock (this)
                {
                    _ControlledPropertyChanged += value;
                }
            }
            remove
            {
                lock (this)
                {
                    _ControlledPropertyChanged -= value;
                }
            }
        }


        #endregion

        #region Members

        private ResizeBoxCollection _ResizeBoxes = new ResizeBoxCollection();
        private PointF _Location;
        private Color _BorderColor;
        private Color _FillColor;
        private float _BorderWidth;
        private Pen _BorderPen;
        private Brush _FillBrush;
        private string _FontName = _DEFAULT_FONT_NAME;
        private float _FontSize = _DEFAULT_FONT_SIZE;
        private bool _Bold = false;
        private bool _Italic = false;
        private bool _Underline = false;
        private Color _ForeColor = _DEFAULT_FONT_COLOR;
        private StringAlignment _VerticalAlignment = StringAlignment.Center;
        private StringAlignment _HorizontalAlignment = StringAlignment.Near;
        private ArrayList _Links;
        private Diagram _ContainingDiagram = null;

        #endregion

        #region Construction

        /// <summary>
        /// New objects start with a black border, a transparent fill and a negative border width,
        /// which means no border. The setters build the pen and brush.
        /// </summary>
        public DiagramObject(PersistableDocument doc)
            : base(doc)
        {
            BorderColor = Color.Black;
            FillColor = Color.Transparent;
            BorderWidth = -1f;
            _Links = new ArrayList();
        }

        /// <summary>
        /// This overload leaves the colors, pen and brush unset until Load or a setter assigns
        /// them.
        /// </summary>
        public DiagramObject(PersistableDocument doc, Guid id)
            : base(doc, id)
        {
            _Links = new ArrayList();
        }

        private void CopyTo(DiagramObject obj)
        {
        }

        /// <summary>
        /// Copies into newDoc. The copy belongs to no diagram, gets its own copies of the resize
        /// boxes, and owns copies of the links. Colors and width go through the setters, so the
        /// copy builds its own pen and brush.
        /// </summary>
        public virtual DiagramObject Copy(PersistableDocument newDoc)
        {
            DiagramObject newObj = (DiagramObject)CopyToDocument(newDoc);
            newObj._ContainingDiagram = null;
            newObj._ResizeBoxes = ResizeBoxes.DeepCopy(newDoc);
            newObj.BorderColor = BorderColor;
            newObj.BorderWidth = BorderWidth;
            newObj.FillColor = FillColor;
            newObj._Links = new ArrayList();
            newObj._FirstTargetChanged = null;
            foreach (Link link in _Links)
            {
                Link newLink = (Link)link.Copy(newDoc, newObj);
                newObj._Links.Add(newLink);
                newLink.FirstTargetChanged += new EventHandler(newObj.Link_FirstTargetChanged);
            }
            // The annotation is looked up in this object's document and registered for the copy in
            // newDoc.
            Annotation annotation = ContainingDocument.GetAnnotation(this);
            if (annotation != null)
            {
                Annotation newAnnotation = annotation.Copy(newDoc, newObj);
                newDoc.AddAnnotation(newObj, newAnnotation);
            }
            return newObj;
        }

        public virtual DiagramObject Copy()
        {
            return Copy(ContainingDocument);
        }
        #endregion

        #region Properties

        public ResizeBoxCollection ResizeBoxes
        {
            get
            {
                return _ResizeBoxes;
            }
        }

        public virtual TextEditCapabilities TextEditCapabilities
        {
            get
            {
                return TextEditCapabilities.None;
            }
        }

        /// <summary>
        /// The size of the diagram object.
        /// </summary>
        public virtual SizeF Size
        {
            get
            {
                return (SizeF)Rectangle.Size;
            }
        }

        /// <summary>
        /// The location of the diagram object.  This is the position of the top-left corner of the bounding rectangle,
        /// or the top left corner of the selection rectangle, if they differ.
        /// </summary>
        public PointF Location
        {
            get
            {
                return _Location;
            }
            // Setting Location raises LocationChanged. Move raises Moved instead.
            set
            {
                _Location = value;
                OnLocationChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// The color of the border around the diagram object.
        /// </summary>
        public Color BorderColor
        {
            get { return _BorderColor; }
            set
            {
                _BorderColor = value;
                UpdateBorderPen();
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// The color with which the diagram object is filled.  Transparent colors are handeled specially.
        /// </summary>
        public Color FillColor
        {
            get { return _FillColor; }
            set
            {
                _FillColor = value;
                UpdateFillBrush();
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// The width of the border around the diagram object.  If this value is negative, there is no border.
        /// </summary>
        public float BorderWidth
        {
            get { return _BorderWidth; }
            set
            {
                _BorderWidth = value;
                UpdateBorderPen();
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }
        /// <summary>
        /// Gives access to the border pen, which is rebuilt whenever the border color or width changes.
        /// </summary>
        protected Pen BorderPen
        {
            get
            {
                return _BorderPen;
            }
        }

        /// <summary>
        /// Gives access to the fill brush, which is rebuilt whenever the fill color changes.
        /// </summary>
        protected Brush FillBrush
        {
            get
            {
                return _FillBrush;
            }
        }

        /// <summary>
        /// How the text in the diagram object should be aligned vertically.
        /// 0 = Top, 1 = Center, 2 = Bottom.  Other values will behave strangely.
        /// </summary>
        public StringAlignment VerticalAlignment
        {
            get { return _VerticalAlignment; }
            set
            {
                _VerticalAlignment = value;
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// How the text in the diagram object should be aligned horizontally.
        /// 0 = Near, 1 = Center, 2 = Far.  Other values will behave strangely.
        /// </summary>
        public StringAlignment HorizontalAlignment
        {
            get { return _HorizontalAlignment; }
            set
            {
                _HorizontalAlignment = value;
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// The annotation that has been applied to this specific object.  If no annotation has been applied,
        /// the return value will be null.
        /// </summary>
        public Annotation Annotation
        {
            get
            {
                return ContainingDocument.GetAnnotation(this);
            }
        }

        /// <summary>
        /// This property return the diagram that this object currently belongs to.
        /// </summary>
        public Diagram ContainingDiagram
        {
            get
            {
                return _ContainingDiagram;
            }
        }

        internal void SetContainer(Diagram d)
        {
            _ContainingDiagram = d;
            OnContainerChanged(EventArgs.Empty);
        }
        #endregion

        #region Text Properties
        /// <summary>
        /// Builds a new Font from the separate fields on every read. Font is IDisposable, so the
        /// caller owns the returned instance.
        /// </summary>
        public Font Font
        {
            get
            {
                FontStyle fstyle = 0;
                if (_Bold) fstyle |= FontStyle.Bold;
                if (_Italic) fstyle |= FontStyle.Italic;
                if (_Underline) fstyle |= FontStyle.Underline;
                return new Font(_FontName, _FontSize, fstyle);
            }
            // Only the name, size and style flags are taken; the passed Font itself is not kept.
            set
            {
                _FontName = value.Name;
                _FontSize = value.Size;
                _Bold = value.Bold;
                _Italic = value.Italic;
                _Underline = value.Underline;
            }
        }

        /// <summary>
        /// The name of the font in which to render the text in this object or to use for new objects.
        /// </summary>
        public string FontName
        {
            get { return _FontName; }
            set
            {
                _FontName = value;
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// The size of the font, in points, in which to render the text in this object or to use for new objects.
        /// </summary>
        public float FontSize
        {
            get { return _FontSize; }
            set
            {
                _FontSize = value;
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Determines whether to render the text in this object in bold or to use bold for new text.
        /// </summary>
        public bool Bold
        {
            get { return _Bold; }
            set
            {
                _Bold = value;
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Determines whether to render text in italics or to use italics for new text.
        /// </summary>
        public bool Italic
        {
            get { return _Italic; }
            set
            {
                _Italic = value;
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Determines whether to render text underlined or to use underlines for new text.
        /// </summary>
        public bool Underline
        {
            get { return _Underline; }
            set
            {
                _Underline = value;
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// The color in which to render the text in this object or to use for new objects.
        /// </summary>
        public Color ForeColor
        {
            get { return _ForeColor; }
            set
            {
                _ForeColor = value;
                OnControlledPropertyChanged(EventArgs.Empty);
            }
        }
        #endregion

        #region Persistence

        public override string PropertyIdentifier
        {
            get
            {
                return "Quaratia::DiagramObject";
            }
        }

        #endregion

        #region Protected Methods

        protected void AddResizeBox(ResizeBox box)
        {
            ResizeBoxes.Add(box);
        }

        /// <summary>
        /// Shifts by offset and raises Moved, not LocationChanged.
        /// </summary>
        public void Move(SizeF offset)
        {
            _Location.X += offset.Width;
            _Location.Y += offset.Height;
            OnMoved(EventArgs.Empty);
        }

        /// <summary>
        /// Commits a pending resize. The collection must hold a TopLeft box, because the step below
        /// indexes it directly.
        /// </summary>
        public virtual void Resize()
        {
            // Each box's drag is folded into its committed offset and then cleared. After this,
            // GetResizeBoxRectangles and GetOffsetResizeBoxRectangles give the same result.
            foreach (ResizeBox box in ResizeBoxes)
            {
                box.Offset += box.MovementOffset;
                box.MovementOffset = (DualSize)SizeF.Empty;
            }

            // sanity check:  make sure everything isn't off in one direction
            ResizeBox topleftbox = ResizeBoxes[ResizeBoxPosition.TopLeft];
            // The top-left box becomes the new origin. Its offset moves into the location, and
            // every box, the top-left one included, shifts back by the same amount, so the
            // top-left offset ends at zero. Example: a top-left offset of (0.5, -0.25) moves the
            // location by (0.5, -0.25) and turns an offset of (2, 1) on another box into (1.5,
            // 1.25).
            _Location.X += topleftbox.Offset.Width;
            _Location.Y += topleftbox.Offset.Height;
            DualSize shiftback = new DualSize(-topleftbox.Offset.Width, -topleftbox.Offset.Height);
            foreach (ResizeBox box in ResizeBoxes)
                box.Offset += shiftback;

            OnResized(EventArgs.Empty);
        }

        /// <summary>
        /// Border thickness in world units. A negative width means no border and gives zero. Zero
        /// is a hairline, taken as one device unit expressed in world units. A positive width is in
        /// points, 72 to the inch, so 3 becomes 3/72, about 0.042.
        /// </summary>
        protected DualSize GetWorldBorderSize(Graphics gfx)
        {
            if (BorderWidth < 0)
                return new DualSize(0, 0);

            else if (BorderWidth == 0)
            {
                return DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device,
                    (SizeF)new DualSize(1, 1), gfx);
            }

            else
                return new DualSize(BorderWidth / 72, BorderWidth / 72);
        }

        private void UpdateBorderPen()
        {
            _BorderPen = new Pen(BorderColor, BorderWidth);
        }

        private void UpdateFillBrush()
        {
            _FillBrush = new SolidBrush(FillColor);
        }

        /// <summary>
        /// This method returns a hashtable mapping the resize boxes in this object
        /// to the absolute positions (as rectangles) that they appear at.  This table
        /// is guaranteed not to return null; objects that have no resize boxes will
        /// just return an empty Hashtable.
        /// </summary>
        protected virtual Hashtable GetResizeBoxRectangles(Graphics gfx)
        {
            // Keys are the ResizeBox instances and values are DualRectangle handle bounds in world
            // units.
            Hashtable rbRectTable = new Hashtable();

            DualRectangle rect = Rectangle;
            ResizeBoxCollection rBoxes = ResizeBoxes;
            // The handle is a fixed 8-by-8 in device units, converted to world units here so it
            // keeps the same screen size at any zoom.
            DualSize rBoxSize = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, _DragRectangleSize, gfx);

            DualSize halfBoxSize = new DualSize(rBoxSize.Width / 2, rBoxSize.Height / 2);
            for (int i = 0; i < rBoxes.Count; i++)
            {
                // Each handle is centred on the object's location plus the box offset. Example:
                // with a handle 0.1 world units wide and tall, an offset of (2, 1) puts the
                // handle's corner at the location plus (1.95, 0.95).
                DualRectangle brect = new DualRectangle(
                    DrawingFunctions.OffsetPoint((PointF)rect.Location, (SizeF)(rBoxes[i].Offset - halfBoxSize)),
                    (SizeF)rBoxSize);

                rbRectTable[rBoxes[i]] = brect;
            }

            return rbRectTable;
        }

        /// <summary>
        /// Similar to GetResizeBoxRectangles, but assumes that the object will be transformed by
        /// the offset and that the resize boxes will follow.  As a result, we get new positions
        /// for all the rectangles.
        /// </summary>
        protected virtual Hashtable GetOffsetResizeBoxRectangles(Graphics gfx)
        {
            Hashtable rbRectTable = new Hashtable();

            RectangleF rect = (RectangleF)Rectangle;
            ResizeBoxCollection rBoxes = ResizeBoxes;
            SizeF rBoxSize = (SizeF)DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, _DragRectangleSize, gfx);

            DualSize halfBoxSize = new DualSize(rBoxSize.Width / 2, rBoxSize.Height / 2);
            for (int i = 0; i < rBoxes.Count; i++)
            {
                // MovementOffset is added on top of Offset, which places each handle where it will
                // sit once Resize commits the drag.
                DualRectangle brect = new DualRectangle(
                    DrawingFunctions.OffsetPoint(rect.Location, (SizeF)(rBoxes[i].Offset + rBoxes[i].MovementOffset - halfBoxSize)),
                    rBoxSize
                );

                rbRectTable[rBoxes[i]] = brect;
            }

            return rbRectTable;
        }
        #endregion

        #region Rendering

        /// <summary>
        /// This function returns a CSS style fragment that describes the basic rendering properties for
        /// the control, which all render controls need.  The fragment does not contain typical delimiters
        /// or parenthesis; you must supply any delimiters or parens.
        /// </summary>
        /// <param name="parent">The parent of this object.  Location properties are
        /// relative to the parent, if not null.</param>
        public virtual string GetBaseStyles(DiagramObject parent)
        {
            // The default origin is (0, 0). For a parent that is not a ReferenceDiagramObject, the
            // position is simply shifted by the parent's own left and top.
            DualRectangle parentRect = new DualRectangle(
                0,
                0,
                1,
                1);

            // Inside a reference, positions are taken relative to the referenced diagram's
            // bounding box and then placed at the parent. Example: an object at left 3 in a
            // diagram whose objects start at left 2, shown through a parent at left 5, gets left 3
            // - 2 + 5 = 6in.
            if (parent is ReferenceDiagramObject)
            {
                var reference = (ReferenceDiagramObject)parent;
                var targetDiagram = reference.ContainedReference.Diagram;
                parentRect = (DualRectangle) targetDiagram.DiagramObjects.BoundingRectangle;
            }

            string s = "position:absolute; left:{0}in; top:{1}in; width:{2}in; height:{3}in; {4}; {5}; text-align:{6} ";
            // The border fragment is left out when BorderWidth is negative. The fill is left out
            // when the color is exactly the named Color.Transparent. Load maps stored transparent
            // values back to that named color, so this test still holds after reloading.
            object[] parms = new object[7] {
                (parent == null) ? Rectangle.Left  : Rectangle.Left - parentRect.Left + parent.Rectangle.Left,
                (parent == null) ? Rectangle.Top : Rectangle.Top - parentRect.Top + parent.Rectangle.Top,
				Rectangle.Width,
				Rectangle.Height,
				( BorderWidth >= 0 ) ? GetBorderStyles() : "",
				( FillColor != Color.Transparent ) ? GetBackgroundStyles() : "",
                GetTextAlignment()
            };
            return string.Format(CultureInfo.InvariantCulture, s, parms);
        }


        /// <summary>
        /// This function returns a CSS style fragment that describes the horizontal alignment for the
        /// text in this object.
        /// </summary>
        protected string GetTextAlignment()
        {
            if (HorizontalAlignment == StringAlignment.Center)
                return "center";
            else if (HorizontalAlignment == StringAlignment.Far)
                return "right";
            else if (HorizontalAlignment == StringAlignment.Near)
                return "left";
            else
                return "left";
        }

        /// <summary>
        /// This function returns a CSS style fragment that describes the border styles that should
        /// be applied to the style of an object.
        /// </summary>
        protected string GetBorderStyles()
        {
            // A zero-width hairline is written as 1px. Other widths are written as their number of
            // points with a px unit.
            return string.Format("border-style:solid; border-width:{0}; border-color:{1}", (BorderWidth == 0) ? "1px" : BorderWidth.ToString(CultureInfo.InvariantCulture) + "px", GetHexRgbValue(BorderColor));
        }

        /// <summary>
        /// This function returns a CSS style fragment that describes the background color and
        /// background image (for images and textures) that should be applied to the object.
        /// </summary>
        protected string GetBackgroundStyles()
        {
            return string.Format("background-color:{0}", GetHexRgbValue(FillColor));
        }


        /// <summary>
        /// This function returns a hexadecimal value used by all the tags that take colors
        /// </summary>
        string GetHexRgbValue(Color color)
        {
            // Alpha is dropped and only red, green and blue appear. Example: R 10, G 200, B 255
            // gives #0AC8FF.
            return string.Format("#{0:X2}{1:X2}{2:X2}",
                color.R, color.G, color.B);
        }
        #endregion

        #region Selection Borders

        /// <summary>
        /// Draws the diagram object's selection border.
        /// </summary>
        /// <param name="rect">The location and size to render the border around.</param>
        /// <param name="rbRectTable">Locations and sizes to render the resize boxes around.</param>
        private void DrawSelectionBorder(Graphics gfx, RectangleF rect, Hashtable rbRectTable)
        {
            // The handle table is overwritten in place with device-space rectangles, so the
            // caller's table holds device values afterwards. It must have an entry for every box
            // in ResizeBoxes.
            ResizeBoxCollection rBoxes = ResizeBoxes;
            RectangleF objRect = rect;

            // Transform the rects into device space
            RectangleF dRect = (RectangleF)DrawingFunctions.TransformRectangle(CoordinateSpace.Device,
                CoordinateSpace.World, (DualRectangle)objRect, gfx);

            foreach (ResizeBox rb in rBoxes)
            {
                DualRectangle wRect = (DualRectangle)rbRectTable[rb];
                rbRectTable[rb] =
                    DrawingFunctions.TransformRectangle(CoordinateSpace.Device,
                        CoordinateSpace.World, wRect, gfx);
            }

            // PageUnit is switched to Display so the outline and handles are drawn in device
            // pixels and keep their screen size. Saving first lets Restore put back the caller's
            // unit and transform.
            GraphicsState state = gfx.Save();

            gfx.PageUnit = GraphicsUnit.Display;

            gfx.DrawRectangle(_SelectBorderPen, dRect.X, dRect.Y, dRect.Width, dRect.Height);

            foreach (ResizeBox rb in rBoxes)
            {
                DualRectangle deviceBoxRect = (DualRectangle)rbRectTable[rb];
                // Boxes the user may drag and boxes fixed in place are filled with different
                // brushes.
                Brush drawBrush = (rb.AllowUserMove) ? _AllowMoveDragRectangleBrush : _NoMoveDragRectangleBrush;
                gfx.FillRectangle(drawBrush, (RectangleF)deviceBoxRect);
                gfx.DrawRectangle(_HairlinePen, deviceBoxRect.X, deviceBoxRect.Y, deviceBoxRect.Width, deviceBoxRect.Height);
            }

            gfx.Restore(state);
        }

        public virtual void DrawSelectionBorder(Graphics gfx)
        {
            DrawSelectionBorder(gfx, (RectangleF)Rectangle, GetResizeBoxRectangles(gfx));
        }

        public virtual void DrawMoveSelectionBorder(Graphics gfx)
        {
            DrawSelectionBorder(gfx, (RectangleF)MovedRectangle, GetOffsetResizeBoxRectangles(gfx));
        }

        /// <summary>
        /// Returns the smallest rectangle that this object can ever appear in.  This rectangle
        /// then only approximately masks the invalidated portion.
        /// </summary>
        public virtual RectangleF GetInvalidRectangle(Graphics gfx, bool selected)
        {
            return GetInvalidRectangleFor(gfx, selected, (RectangleF)Rectangle);
        }

        /// <summary>
        /// Like the corresponding Graphics function, except that it allows you to
        /// specify the invalidated rect for the moved position separately from where
        /// we would render.
        /// </summary>
        public virtual RectangleF GetInvalidMovedRectangle(Graphics gfx, bool selected)
        {
            return GetInvalidRectangleFor(gfx, selected, (RectangleF)MovedRectangle);
        }


        private RectangleF GetInvalidRectangleFor(Graphics gfx, bool selected, RectangleF rect)
        {
            // When selected, the area grows by half a handle on every side, so handles centred on
            // the edges are repainted. It also gets one more device unit at the right and bottom
            // for the outline's last pixel. Example: rect (1, 1, 2, 2) with a 0.1 handle and a
            // 0.01 device unit gives (0.95, 0.95, 2.11, 2.11).
            if (selected)
            {
                SizeF rBoxSize = (SizeF)DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device,
                    new SizeF(_DragRectangleSize.Width, _DragRectangleSize.Height), gfx);
                SizeF minsize = (SizeF)DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device,
                    new SizeF(1f, 1f), gfx);

                return new RectangleF(rect.X - rBoxSize.Width / 2,
                    rect.Y - rBoxSize.Height / 2,
                    rect.Width + rBoxSize.Width + minsize.Width,
                    rect.Height + rBoxSize.Height + minsize.Height);
            }

            else
            {
                // Unselected, only the right and bottom grow, by one device unit, because a GDI+
                // outline reaches one pixel past the rectangle's width and height.
                SizeF minsize = (SizeF)DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device,
                    new SizeF(1f, 1f), gfx);

                return new RectangleF(rect.X,
                    rect.Y,
                    rect.Width + minsize.Width,
                    rect.Height + minsize.Height);
            }
        }

        #endregion // Selection Borders

        #region Saving and Loading

        public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
        {
            ctx.SaveEntry("location-x", new Scalar(_Location.X, ctx.DocumentContext));
            ctx.SaveEntry("location-y", new Scalar(_Location.Y, ctx.DocumentContext));
            ctx.SaveEntry("font-name", new Scalar(_FontName, ctx.DocumentContext));
            // Font size is written as text tagged ScalarType.Single.
            ctx.SaveEntry("font-size", new Scalar(ScalarType.Single, _FontSize.ToString(), ctx.DocumentContext));
            ctx.SaveEntry("font-bold", new Scalar(_Bold.ToString(), ctx.DocumentContext));
            ctx.SaveEntry("font-italic", new Scalar(_Italic.ToString(), ctx.DocumentContext));
            ctx.SaveEntry("font-underline", new Scalar(_Underline.ToString(), ctx.DocumentContext));
            ctx.SaveEntry("fore-color", new Scalar(ForeColor.ToArgb(), ctx.DocumentContext));
            ctx.SaveEntry("border-color", new Scalar(_BorderColor.ToArgb(), ctx.DocumentContext));
            ctx.SaveEntry("fill-color", new Scalar(_FillColor.ToArgb(), ctx.DocumentContext));
            ctx.SaveEntry("border-width", new Scalar(_BorderWidth, ctx.DocumentContext));
            // Resize boxes and links are written as references in list order. Load restores that
            // order, which keeps the first link as the editing link.
            OrderedList resizeBoxList = new OrderedList(ctx.DocumentContext);
            ctx.SaveEntry("resize-boxes", resizeBoxList);
            foreach (ResizeBox box in _ResizeBoxes)
                resizeBoxList.SaveEntry(new ObjectReference(box, ctx.DocumentContext));
            ctx.SaveEntry("containing-diagram", new ObjectReference(_ContainingDiagram, ctx.DocumentContext));
            OrderedList linkList = new OrderedList(ctx.DocumentContext);
            ctx.SaveEntry("links", linkList);
            foreach (Link link in _Links)
                linkList.SaveEntry(new ObjectReference(link, ctx.DocumentContext));
            ctx.SaveEntry("vertical-alignment", new Scalar(_VerticalAlignment.ToString(), ctx.DocumentContext));
            ctx.SaveEntry("horizontal-alignment", new Scalar(_HorizontalAlignment.ToString(), ctx.DocumentContext));
        }

        /// <summary>
        /// Reads the same keys that Save writes, so a renamed key must change in both. Entries are
        /// read by key, so their order here need not match Save.
        /// </summary>
        public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
        {
            _Location.X = (float)((Scalar)ctx.GetEntry("location-x")).Value;
            _Location.Y = (float)((Scalar)ctx.GetEntry("location-y")).Value;
            // Color.FromArgb never yields the named Color.Transparent, and a named color compares
            // unequal to an unnamed one with the same value. A stored value equal to the
            // transparent constant is therefore mapped back to the named color. Going through the
            // setter also rebuilds the pen and raises ControlledPropertyChanged.
            BorderColor = Color.FromArgb((int)((Scalar)ctx.GetEntry("border-color")).Value);
            if (BorderColor.ToArgb() == _TRANSPARENT_ARGB)
                BorderColor = Color.Transparent;
            _FontName = (string)((Scalar)ctx.GetEntry("font-name")).Value;
            _FontSize = (float)((Scalar)ctx.GetEntry("font-size")).Value;
            // Booleans are stored as their ToString text and read back with bool.Parse, which
            // accepts True and False in any case.
            _Bold = bool.Parse(((Scalar)ctx.GetEntry("font-bold")).Value.ToString());
            _Italic = bool.Parse(((Scalar)ctx.GetEntry("font-italic")).Value.ToString());
            _Underline = bool.Parse(((Scalar)ctx.GetEntry("font-underline")).Value.ToString());
            _ForeColor = Color.FromArgb((int)((Scalar)ctx.GetEntry("fore-color")).Value);
            FillColor = Color.FromArgb((int)((Scalar)ctx.GetEntry("fill-color")).Value);
            if (FillColor.ToArgb() == _TRANSPARENT_ARGB)
                FillColor = Color.Transparent;
            BorderWidth = (float)((Scalar)ctx.GetEntry("border-width")).Value;
            OrderedList resizeBoxList = (OrderedList)ctx.GetEntry("resize-boxes");
            // Boxes are appended to the current collection in their saved order.
            foreach (Saveable savedBox in resizeBoxList.Entries)
            {
                ObjectReference boxRef = (ObjectReference)savedBox;
                AddResizeBox((ResizeBox)boxRef.ReferredObject);
            }
            // The field is set directly, so no ContainerChanged is raised while loading.
            _ContainingDiagram = (Diagram)((ObjectReference)ctx.GetEntry("containing-diagram")).ReferredObject;
            OrderedList linkList = (OrderedList)ctx.GetEntry("links");
            foreach (Saveable savedLink in linkList.Entries)
            {
                ObjectReference linkRef = (ObjectReference)savedLink;
                Link link = (Link)linkRef.ReferredObject;
                _Links.Add(link);
                // Each loaded link is wired the same way AddLink wires one, so later target
                // changes still raise FirstTargetChanged on this object.
                link.FirstTargetChanged += new EventHandler(Link_FirstTargetChanged);
            }
            // Alignments are stored by enum name and parsed ignoring case.
            _VerticalAlignment = (StringAlignment)Enum.Parse(typeof(StringAlignment), (string)((Scalar)ctx.GetEntry("vertical-alignment")).Value, true);
            _HorizontalAlignment = (StringAlignment)Enum.Parse(typeof(StringAlignment), (string)((Scalar)ctx.GetEntry("horizontal-alignment")).Value, true);
        }

        #endregion

        #region Links

        /// <summary>
        /// With checkTargets, only the first link counts, and the result is true when it has at
        /// least one target. Without it, having any link is enough.
        /// </summary>
        public bool HasLinks(bool checkTargets)
        {
            if (_Links.Count == 0)
                return false;
            else if (checkTargets)
            {
                Link link = (Link)_Links[0];
                if (link.Targets.Length > 0)
                    return true;
                else
                    return false;
            }
            else
                return true;
        }

        /// <summary>
        /// The first link is the one being edited. Returns null when there are no links.
        /// </summary>
        public Link GetEditingLink()
        {
            if (HasLinks(false))
                return (Link)_Links[0];
            else
                return null;
        }

        public Link AddLink()
        {
            Link link = new Link(ContainingDocument, this);
            return AddLink(link);
        }

        /// <summary>
        /// FirstTargetChanged is raised at once, since adding may supply a first link where there
        /// was none.
        /// </summary>
        public Link AddLink(Link l)
        {
            _Links.Add(l);
            l.FirstTargetChanged += new EventHandler(Link_FirstTargetChanged);
            OnFirstTargetChanged(EventArgs.Empty);
            return l;
        }

        /// <summary>
        /// Removes every link, not just the first.
        /// </summary>
        public void RemoveLink()
        {
            _Links.Clear();
            OnFirstTargetChanged(EventArgs.Empty);
        }

        private void Link_FirstTargetChanged(object sender, EventArgs e)
        {
            OnFirstTargetChanged(e);
        }

        protected void OnFirstTargetChanged(EventArgs e)
        {
            if (_FirstTargetChanged != null)
                _FirstTargetChanged(this, e);
        }
        #endregion

        #region Events
        protected virtual void OnMoved(EventArgs e)
        {
            if (_Moved != null)
                _Moved(this, e);
        }

        protected virtual void OnResized(EventArgs e)
        {
            if (_Resized != null)
                _Resized(this, e);
        }

        protected virtual void OnLocationChanged(EventArgs e)
        {
            if (_LocationChanged != null)
                _LocationChanged(this, e);
        }

        protected virtual void OnContainerChanged(EventArgs e)
        {
            if (_ContainerChanged != null)
                _ContainerChanged(this, e);
        }

        protected virtual void OnTextEditControllerChanged(EventArgs e)
        {
            if (_TextEditControllerChanged != null)
                _TextEditControllerChanged(this, e);
        }

        protected virtual void OnControlledPropertyChanged(EventArgs e)
        {
            if (_ControlledPropertyChanged != null)
                _ControlledPropertyChanged(this, e);
        }
        #endregion

        #region Abstract Methods

        /// <summary>
        /// The location and size, in world coordinates, of the object
        /// when it is being moved.
        /// </summary>
        public abstract DualRectangle MovedRectangle
        {
            get;
        }

        /// <summary>
        /// The location and size of the object not counting the selection border expansions
        /// </summary>
        public abstract DualRectangle Rectangle
        {
            get;
        }

        /// <summary>
        /// The location and size of the object with the selection border expansions
        /// </summary>
        public abstract DualRectangle BoundingRectangle
        {
            get;
        }

        /// <summary>
        /// Returns true if the given rectangle (in World coordinates) fully contains the object.
        /// </summary>
        public abstract bool IsInsideRectangle(RectangleF rect);

        /// <summary>
        /// Determines whether the passed point lies inside the boundaries of 
        /// this diagram object.
        /// </summary>
        /// <param name="point">The point to test against the diagram.  This must be in Diagram
        /// units, and not in device units.</param>
        /// <returns>True if the point lies inside this object, false otherwise.</returns>
        public abstract bool IsAtPoint(PointF point);

        /// <summary>
        /// Renders the diagram object.
        /// </summary>
        public abstract void Render(DiagramRenderingContext context);

        public abstract void RenderMove(DiagramRenderingContext context);
        #endregion //Abstract Methods

        #region hit detection

        public static bool IsInternal(DiagramObject obj)
        {
            return (obj is IInternalDiagramObject);
        }
        #endregion
    }
}
