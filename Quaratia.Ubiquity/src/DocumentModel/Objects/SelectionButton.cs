/*
 * Supplies the text-editing and layout side of labelled selection buttons, meaning a check box or
 * radio circle beside text, plus the undoable edit that sets their Selected flag. The object's
 * rectangle is split between a fixed-size box and the text. The box goes on the left for Near
 * alignment and on the right otherwise, both for drawing and in the editor. Editing nests the base
 * class's text panel inside a second static panel, together with a box control each subclass
 * supplies. Hiding that outer panel after it has been shown saves the text through the base and
 * takes the box control out.
 */
#region Using Directives

using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

using Quaratia.Ubiquity;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.Drawing;
#endregion

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
    /// <summary>
    /// The old value is read when the edit is built, so build it before changing Selected. Commit
    /// sets the new value and RollBack restores the old one.
    /// </summary>
    public class SelectionButtonEdit : DocumentEdit
    {
        private SelectionButton _EditedObject;
        private bool _OldSelected;
        private bool _NewSelected;

        public SelectionButtonEdit(SelectionButton sb, bool newSelected)
        {
            _EditedObject = sb;
            _OldSelected = sb.Selected;
            _NewSelected = newSelected;
        }

        public SelectionButton EditedObject
        {
            get { return _EditedObject; }
        }

        public override void Commit()
        {
            _EditedObject.Selected = _NewSelected;
            base.Commit();
        }

        public override void RollBack()
        {
            _EditedObject.Selected = _OldSelected;
            base.RollBack();
        }
    }

    public abstract class SelectionButton : PlainTextObject
    {
        #region Private Static Fields

        /// <summary>
        /// Shared by every selection button, like the text editor of PlainTextObject.
        /// </summary>
        private static ControlledPanel _EDITOR_CONTAINER = new ControlledPanel();

        #endregion

        #region Internal State

        /// <summary>
        /// Set while an editor is open and cleared by SaveEditorChanges. The editor-rectangle
        /// methods read the text box's alignment through it.
        /// </summary>
        ControlledTextBox _CurrentTextEditor;
        Control _CurrentSelectionBox;

        IDiagramEditor _DiagramEditor;

        /// <summary>
        /// Gap in device pixels between the box and the text. Like the box size, it is converted to
        /// world units before use; with the page unit set to inches at 96 dots per inch and no
        /// other scaling, 13 pixels is about 0.135.
        /// </summary>
        const float _PADDING = 2;
        /// <summary>
        /// The check box or radio circle, in device pixels.
        /// </summary>
        protected static readonly DualSize _SELECTION_BUTTON_SIZE = new DualSize(13, 13);

        #endregion

        #region Public Members

        /// <summary>
        /// New buttons put one line of text beside a box on the left, centred vertically.
        /// </summary>
        public SelectionButton(PersistableDocument doc) : base(doc)
        {
            HorizontalAlignment = StringAlignment.Near;
            VerticalAlignment = StringAlignment.Center;
            Wordwrap = false;
        }

        public SelectionButton(PersistableDocument doc, Guid id) : base(doc, id)
        {
        }

        private bool _Selected = false;
        public bool Selected
        {
            get { return _Selected; }
            set { _Selected = value; }
        } 

        /// <summary>
        /// Works in world units. The box is centred vertically in the object's rectangle, at its
        /// left edge for Near alignment and at its right edge otherwise. Example: a rectangle at Y
        /// 1 with height 0.5 and a box 0.135 high gives a top of 1 + 0.25 - 0.0675 = 1.1825.
        /// </summary>
        public virtual DualRectangle GetSelectionBoxRectangle(Graphics gfx)
        {
            DualRectangle borderBounds = Rectangle;

            DualSize ssbSize = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, _SELECTION_BUTTON_SIZE, gfx);            

            DualSize padding = new DualSize(_PADDING, _PADDING);
            DualSize spadding = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, padding, gfx);

            float yOffset = borderBounds.Y + borderBounds.Height / 2 - ssbSize.Height / 2;

            if (HorizontalAlignment == StringAlignment.Near) return new DualRectangle(borderBounds.X, yOffset, ssbSize.Width, ssbSize.Height);
            else return new DualRectangle(borderBounds.Right - ssbSize.Width, yOffset, ssbSize.Width, ssbSize.Height);
        }

        /// <summary>
        /// The virtual selection box rectangle - i.e., the rectangle we'd need to render
        /// if we were rendering onto the panel.
        /// </summary>
        public virtual DualRectangle GetSelectionBoxEditorRectangle(Graphics gfx)
        {
            DualRectangle borderBounds = Rectangle;

            DualSize ssbSize = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, _SELECTION_BUTTON_SIZE, gfx);            

            DualSize padding = new DualSize(_PADDING, _PADDING);
            DualSize spadding = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, padding, gfx);

            // Positions are relative to the outer editor panel, which sits at the object's
            // position, so the origin is 0 and only the height centres. Alignment comes from the
            // open text box, so it follows changes made while editing, which means an editor must
            // be open.
            float yOffset = borderBounds.Height / 2 - ssbSize.Height / 2;
            
            if (_CurrentTextEditor.HorizontalAlignment == StringAlignment.Near) return new DualRectangle(0, yOffset, ssbSize.Width, ssbSize.Height);
            else return new DualRectangle(borderBounds.Width - ssbSize.Width, yOffset, ssbSize.Width, ssbSize.Height);
        }

        /// <summary>
        /// The text gets what is left beside the box and padding. For Near it starts after them;
        /// otherwise it starts at the left edge and ends before them. Example: width 2 with a 0.135
        /// box and 0.02 padding leaves 1.845.
        /// </summary>
        public override DualRectangle GetTextRectangle(Graphics gfx)
        {
            DualRectangle borderBounds = Rectangle;

            DualSize ssbSize = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, _SELECTION_BUTTON_SIZE, gfx);

            DualSize padding = new DualSize(_PADDING, _PADDING);
            DualSize spadding = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, padding, gfx);

            if (HorizontalAlignment == StringAlignment.Near) return new DualRectangle(borderBounds.X + ssbSize.Width + spadding.Width, borderBounds.Y, borderBounds.Width - spadding.Width - ssbSize.Width, borderBounds.Height);
            else return new DualRectangle(borderBounds.X, borderBounds.Y, borderBounds.Width - spadding.Width - ssbSize.Width, borderBounds.Height);
        }

        /// <summary>
        /// Same split, but relative to the editor panel. It uses the open text box's alignment when
        /// there is one, else the object's.
        /// </summary>
        public override DualRectangle GetTextEditorRectangle(Graphics gfx)
        {
            DualRectangle borderBounds = Rectangle;

            DualSize ssbSize = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, _SELECTION_BUTTON_SIZE, gfx);

            DualSize padding = new DualSize(_PADDING, _PADDING);
            DualSize spadding = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, padding, gfx);

            StringAlignment align = _CurrentTextEditor == null ? HorizontalAlignment : _CurrentTextEditor.HorizontalAlignment;

            if (align == StringAlignment.Near) return new DualRectangle(ssbSize.Width + spadding.Width, 0, borderBounds.Width - spadding.Width - ssbSize.Width, borderBounds.Height);
            else return new DualRectangle(0, 0, borderBounds.Width - spadding.Width - ssbSize.Width, borderBounds.Height);            
        }        

        /// <summary>
        /// Always true, so text edits and their rollbacks always refit the size.
        /// </summary>
        public override bool AutoSize
        {
            get { return true; }
        }

        /// <summary>
        /// Keeps the base text height but never goes below the box: one line measuring 0.12 beside
        /// a 0.135 box gives 0.135.
        /// </summary>
        protected override DualSize GetAutoSize(float width)
        {
            Panel p = _EDITOR_CONTAINER;
            Graphics gfx = p.CreateGraphics();
            gfx.PageUnit = GraphicsUnit.Inch; 
           
            DualSize selectionBoxSize = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, _SELECTION_BUTTON_SIZE, gfx);

            DualSize requiredSize = base.GetAutoSize(width);
            requiredSize.Height = Math.Max(selectionBoxSize.Height, requiredSize.Height);
            gfx.Dispose();
            return requiredSize;
        }

        #endregion Public Members

        #region Event Handlers

        /// <summary>
        /// Lays out the editor again so the box moves to the side the new alignment asks for.
        /// </summary>
        private void CurrentTextEditor_HorizontalAlignmentChanged(object sender, System.EventArgs e)
        {
            LayoutPanel();
        }

        #endregion

        #region Editing Methods

        protected IDiagramEditor DiagramEditor
        {
            get { return _DiagramEditor; }
        }

        /// <summary>
        /// Places the subclass's box control inside the outer panel using the panel-relative box
        /// rectangle, and moves the outer panel onto the object's rectangle in device pixels. It
        /// needs the diagram editor and the current text box set first.
        /// </summary>
        private void LayoutPanel()
        {
            ControlledPanel p = _EDITOR_CONTAINER;
            
            Graphics gfx = p.CreateGraphics();
            _DiagramEditor.ApplyCurrentTransform(gfx);            
            Rectangle virtualBounds = (Rectangle)DrawingFunctions.TransformRectangle(CoordinateSpace.Device, CoordinateSpace.World, GetSelectionBoxEditorRectangle(gfx), gfx);
            
            _CurrentSelectionBox = SelectionBoxControl;
            _CurrentSelectionBox.Location = virtualBounds.Location;
            _CurrentSelectionBox.Size = virtualBounds.Size;

            Rectangle borderBounds = (Rectangle)DrawingFunctions.TransformRectangle(CoordinateSpace.Device, CoordinateSpace.World, Rectangle, gfx);
            p.Location = borderBounds.Location;
            p.Size = borderBounds.Size;

            gfx.Dispose();
        }

        /// <summary>
        /// Order matters. The diagram editor is stored before LayoutPanel needs it, and the text
        /// box is taken from the base panel before LayoutPanel reads its alignment. The outer panel
        /// starts hidden so that showing it later raises VisibleChanged with Visible true.
        /// </summary>
        public override object GetEditor(IDiagramEditor diagEd, out EditMode mode)
        {
            _DiagramEditor = diagEd;
            ControlledPanel p = _EDITOR_CONTAINER;
            p.GotFocus += new EventHandler(Container_GotFocus);
            p.Visible = false;
            Panel textPanel = (Panel)base.GetEditor(diagEd, out mode);
            // The base adds only the text box to its panel, so it is the first control.
            _CurrentTextEditor = textPanel.Controls[0] as ControlledTextBox;

            LayoutPanel();

            _CurrentTextEditor.HorizontalAlignmentChanged += new EventHandler(CurrentTextEditor_HorizontalAlignmentChanged);
            p.VisibleChanged += new EventHandler(Editor_VisibleChanged);
                
            // The text panel is added first, so it becomes Controls[0], which Container_GotFocus
            // focuses.
            p.Controls.Add(textPanel);
            p.Controls.Add(_CurrentSelectionBox);

            _CurrentSelectionBox.Visible = true;
            textPanel.Visible = true;

            return p;
        }

        private bool _HasBeenVisible = false;

        /// <summary>
        /// Same guard as in the base class: save only on a hide that follows a show of the outer
        /// panel.
        /// </summary>
        private void Editor_VisibleChanged(object sender, EventArgs e)
        {
            Panel p = _EDITOR_CONTAINER;
            if (p.Visible) _HasBeenVisible = true;
            if (!p.Visible && _HasBeenVisible) SaveEditorChanges();
        }

        /// <summary>
        /// Focus goes to the text panel, whose own focus handler passes it on to the text box.
        /// </summary>
        private void Container_GotFocus(object sender, EventArgs e)
        {
            _EDITOR_CONTAINER.Controls[0].Focus();
        }

        /// <summary>
        /// The control a subclass shows as its selection box while editing.
        /// </summary>
        public abstract Control SelectionBoxControl { get; }

        /// <summary>
        /// The base save runs first, while the box still holds the typed text, to build and apply
        /// the text edit. Then the handlers are unhooked, the controls removed and the editing
        /// references cleared.
        /// </summary>
        public override void SaveEditorChanges()
        {
            Panel p = _EDITOR_CONTAINER;            
            base.SaveEditorChanges();
            p.VisibleChanged -= new EventHandler(Editor_VisibleChanged);
            _CurrentTextEditor.HorizontalAlignmentChanged -= new EventHandler(CurrentTextEditor_HorizontalAlignmentChanged);

            p.Controls.Remove(_CurrentSelectionBox);
            p.Controls.Remove(_CurrentTextEditor);

            _CurrentTextEditor = null;
            _CurrentSelectionBox = null;
            _HasBeenVisible = false;
        }

        #endregion

        #region Copy, Save and Load Methods

        public override DiagramObject Copy(PersistableDocument newDoc)
        {
            SelectionButton sb = (SelectionButton)base.Copy(newDoc);
            sb.Selected = Selected;
            return sb;
        }

        /// <summary>
        /// Same as the base but without centre alignment, since the layout only tells Near apart
        /// from every other value.
        /// </summary>
        public override TextEditCapabilities TextEditCapabilities
        {
            get
            {
                return TextEditCapabilities.FontFamily |
                    TextEditCapabilities.FontSize |
                    TextEditCapabilities.Bold |
                    TextEditCapabilities.Italic |
                    TextEditCapabilities.Underline |
                    TextEditCapabilities.FontColor |
                    TextEditCapabilities.HorizontalAlignLeft |
                    TextEditCapabilities.HorizontalAlignRight; ;
            }
        }

        public override void Save(Quaratia.Ubiquity.DocumentModel.Saving.DocumentSavingContext.ObjectSavingContext ctx)
        {
            base.Save(ctx);
            // Stored through bool.ToString, as "True" or "False".
            ctx.SaveEntry("selected-state", new Quaratia.Ubiquity.DocumentModel.Saving.Scalar(_Selected.ToString(), ctx.DocumentContext));
        }

        public override void Load(Quaratia.Ubiquity.DocumentModel.Saving.DocumentLoadingContext.ObjectLoadingContext ctx)
        {
            base.Load(ctx);
            // Only the exact string "False" reads as unselected.
            _Selected = ((Scalar)ctx.GetEntry("selected-state")).Value.Equals("False") ? false : true;
        }

        #endregion

    }
}
