using System;
using System.IO;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.Globalization;
using System.Text;
using System.Windows.Forms;
using System.ComponentModel;

using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.DocumentModel.Objects.Editors;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
    #region Checkbox stuff

    /// <summary>
    /// A checkbox object for selection
    /// </summary>
    public class Checkbox: SelectionButton
    {
		/// <summary>
		/// One hidden control is shared by all Checkbox instances. SaveEditorChanges reads its
		/// Checked state to learn what the user chose.
		/// </summary>
		private static CheckBox _CHECKBOX = new CheckBox();

        /// <summary>
        /// Create a new instance of this Checkbox from a specified document
        /// </summary>
        public Checkbox(PersistableDocument doc): 
            base(doc)
        {
        }

        /// <summary>
        /// Create a new instance of this Checkbox using an existing ID
        /// </summary>
        public Checkbox(PersistableDocument doc, Guid id):
            base(doc, id)
        {
        }

        /// <summary>
        /// Draws the dynamic inner elements of the selection box using a lame chekbox
        /// </summary>
        /// <param name="ctx"></param>
        public override void Render(DiagramRenderingContext ctx)
        {
            // delegate to our parent the base-level rendering operations
            if(ctx.Type == DiagramRenderType.Graphics) 
                Render((Graphics)ctx.Context);
            else if(ctx.Type == DiagramRenderType.Html) 
                Render((HtmlRenderingContext)ctx.Context);
            base.Render(ctx);
        }

        #region HTML Rendering
        private void Render(HtmlRenderingContext hrc)
        {
            // This can differ from Diagram.CurrentScriptObjectId since this object can be a child of a ReferenceDiagramObject
            StringBuilder sb = hrc.Html;
            sb.AppendFormat(
				String.Format(
				INPUT_TEMPLATE, 
				hrc.CurrentScriptObjectId, 
				GetBaseStyles(hrc.Parent),
				GetFontStyles(),
				Selected ?
				("checked") :
				("")
                , (HorizontalAlignment == StringAlignment.Far) ? (TextAsHtml) : ""
                , (HorizontalAlignment == StringAlignment.Near) ? (TextAsHtml) : ""
                ));
        }

        /// <summary>
        /// Placeholder {4} puts the text before the box when the alignment is Far, and {5} puts it
        /// after when the alignment is Near. Only one of them is ever filled.
        /// </summary>
        private static string INPUT_TEMPLATE ="\r\n<DIV id={0} style=\"{1}; {2}\">\r\n{4}<INPUT type=checkbox value=checkbox {3} style=\"vertical-align:middle\">{5}\r\n</DIV>\r\n";
        #endregion

        /// <summary>
        /// Render the first-order effects of dragging this object around
        /// </summary>
        /// <param name="ctx"></param>
        public override void RenderMove(DiagramRenderingContext ctx)
        {
            if(ctx.Type == DiagramRenderType.Graphics)
                RenderMove((Graphics)ctx.Context);
        }

		private void Render(Graphics gfx)
		{
			Render(gfx, Rectangle);
		}

		private void RenderMove(Graphics gfx)
		{
			Render(gfx, MovedRectangle);
		}

        private void Render(Graphics gfx, RectangleF rect)
        {
            // The selection box rectangle is converted to device pixels, because the checkbox
            // glyph is drawn with the page transform reset.
            DualRectangle deviceRect = DrawingFunctions.TransformRectangle(
                CoordinateSpace.Device,
                CoordinateSpace.World,
                GetSelectionBoxRectangle(gfx),
                gfx);
            Rectangle bounds = deviceRect;
            // The fill is drawn in world coordinates before the transform is reset.
            gfx.FillRectangle(FillBrush, rect);
            GraphicsState oldState = gfx.Save();
            gfx.PageUnit = GraphicsUnit.Pixel;
            gfx.ResetTransform();
            ControlPaint.DrawCheckBox(gfx, bounds, Selected ? ButtonState.Checked : ButtonState.Normal);
            // The saved state must be restored so base.Render draws with the original transform
            // and units.
            gfx.Restore(oldState);
        }

        /// <summary>
        /// Every Checkbox returns the same shared control.
        /// </summary>
        public override Control SelectionBoxControl
        {
            get
            {
                return _CHECKBOX;
            }
        }

        /// <summary>
        /// The type name as it will appear in the XML encoding
        /// </summary>
        public override string TypeName
        {
            get
            {
				return "Quaratia:DiagramObject:Checkbox";
            }
        }

        /// <summary>
        /// Perform the move we mocked up while editing
        /// </summary>
        public override void SaveEditorChanges()
        {
            base.SaveEditorChanges ();
            // An edit is applied only when the state actually changed, so a plain open and close
            // leaves nothing on the undo stack.
            if(Selected != _CHECKBOX.Checked)
            {
            SelectionButtonEdit sbe = new SelectionButtonEdit(
                this, _CHECKBOX.Checked);
            this.DiagramEditor.ApplyEdit(sbe);
            }
        }
    }
    #endregion

    #region DropDownBox stuff

    /// <summary>
    /// Base class for objects that hold a list of selectable options
    /// </summary>
    public abstract class ListObject : PlainTextObject, IEditableObject
    {
        #region Ivars
        private IDiagramEditor _DiagramEditor;
        private bool _Multiple = false;
        #endregion

        private ArrayList _Options = new ArrayList();

        #region Construction

        public ListObject(PersistableDocument doc): 
            base(doc)
        {}

        public ListObject(PersistableDocument doc, Guid id):
            base(doc, id)
        {}

        #endregion

        #region GetEditor
        /// <summary>
        /// The editor works on copies, so cancelling the dialog leaves the live options untouched.
        /// Accepted changes arrive through Editor_AcceptChanges.
        /// </summary>
        private ArrayList DeepCopyOptions()
        {
            // build a cloned collection of options for editing
            ArrayList copy = new ArrayList();
            foreach (SelectObject child in _Options)
                copy.Add(child.Copy(ContainingDocument));

            return copy;
        }

        public override object GetEditor(IDiagramEditor diagEd, out EditMode mode)
        {
            _DiagramEditor = diagEd;
            // Create editor from all of the options
            ArrayList copy = DeepCopyOptions();
            SelectDropdownEditor e = new SelectDropdownEditor(ContainingDocument, copy, Multiple);
            e.ShowMultiple = AllowMultiple;
            e.AcceptChanges += new System.EventHandler(this.Editor_AcceptChanges);
            mode = EditMode.ModalDialog;
            return e;
        }

        public void Editor_AcceptChanges(object sender, System.EventArgs e)
        {
            // Create the edit...
            SelectDropdownEditor sde = sender as SelectDropdownEditor;
            // Options are replaced through a ListObjectEdit applied by the editor, so the change
            // can be undone.
            ListObjectEdit lde = new ListObjectEdit(this, sde.Options, sde.Multiple);
            
            // have the editor perform it
            _DiagramEditor.ApplyEdit(lde);
        }

        #endregion


        #region Public Interface
        public virtual ArrayList Options
        {
            get
            {
                return _Options;
            }
            set
            {
                 _Options = value;
            }
        }

        public virtual bool Multiple
        {
            get
            {
                return _Multiple;
            }
            set
            {
                _Multiple = value;
            }
        }

        /// <summary>
        /// This returns an empty array when nothing is selected, never null.
        /// </summary>
        public SelectObject[] SelectedObjects
        {
            get
            {
                ArrayList result = new ArrayList();
                foreach(SelectObject obj in Options)
                if(obj.Selected)
                    result.Add(obj);
                return (SelectObject[]) result.ToArray(typeof(SelectObject));
            }
        }

        /// <summary>
        /// When this is false, the editor hides the multiple-selection choice.
        /// </summary>
        public abstract bool AllowMultiple
        {
            get;

        }
        #endregion

        #region Copying

        public override DiagramObject Copy(PersistableDocument newDoc)
        {
            ListObject copy = (ListObject)base.Copy(newDoc);
            copy.Multiple = Multiple;
            // make a copy of the options
            copy.Options = new ArrayList();
            foreach (SelectObject obj in _Options)
            {
                SelectObject child = obj.Copy(newDoc);
                copy._Options.Add(child);
            } 
            return copy;
        }

        #endregion

        public override TextEditCapabilities TextEditCapabilities
        {
            get
            {
                return 
                    TextEditCapabilities.FontFamily |
                    TextEditCapabilities.FontSize |
                    TextEditCapabilities.Bold |
                    TextEditCapabilities.Italic |
                    TextEditCapabilities.Underline |
                    TextEditCapabilities.FontColor;
            }
        }
        
        #region Save and Load
        public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
        {
            base.Save(ctx);
            // bool.ToString writes "True" or "False". Load treats any value other than "False" as
            // true.
            ctx.SaveEntry("multiple", new Scalar(_Multiple.ToString(), ctx.DocumentContext));

            OrderedList optionsList = new OrderedList(ctx.DocumentContext);
            // Options are saved as ordered references, so their order is kept across a save and
            // load.
            ctx.SaveEntry("list-options", optionsList);

            foreach(SelectObject obj in _Options)
                optionsList.SaveEntry(new ObjectReference(obj, ctx.DocumentContext));
        }

        public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
        {
            base.Load(ctx);            

            _Multiple = (((Scalar)ctx.GetEntry("multiple")).Value.Equals("False")) ? false : true;
            OrderedList optionsList = (OrderedList)ctx.GetEntry("list-options");
            // The options are appended to the current list in saved order.
            foreach (Saveable el in optionsList.Entries)
            {
                ObjectReference obj = (ObjectReference)el;
                _Options.Add((SelectObject)obj.ReferredObject);
            }
        }
        #endregion
    }
    /// <summary>
    /// A drop-down list box
    /// </summary>
    public class ComboBox : ListObject
    {

        #region Construction


        /// <summary>
        /// Create a new instance of this DropDownBox from a specified document
        /// </summary>
        public ComboBox(PersistableDocument doc): 
            base(doc)
        {}

        /// <summary>
        /// Create a new instance of this DropDownBox using an existing ID
        /// </summary>
        public ComboBox(PersistableDocument doc, Guid id):
            base(doc, id)
        {}

        #endregion

        #region Rendering
        public override void Render(DiagramRenderingContext ctx)
        {
            // delegate to our parent the base-level rendering operations
            if(ctx.Type == DiagramRenderType.Graphics) 
                Render((Graphics)ctx.Context);
            else if(ctx.Type == DiagramRenderType.Html) 
                Render((HtmlRenderingContext)ctx.Context);
            base.Render(ctx);
        }

        #region HTML Rendering
        private void Render(HtmlRenderingContext hrc)
        {
            // This can differ from Diagram.CurrentScriptObjectId since this object can be a child of a ReferenceDiagramObject
            string myId = hrc.CurrentScriptObjectId;

            // make the drop
            hrc.Html.AppendFormat(
                String.Format(
                DROPDOWN_TEMPLATE, // format string
                myId, // id
                GetBaseStyles(hrc.Parent), // style
                GetFontStyles())); // style
            // list all the options
            foreach(SelectObject obj in Options)
                hrc.Html.Append(
                    String.Format(OPTION_TEMPLATE, System.Net.WebUtility.HtmlEncode(obj.TextValue), (obj.Selected) ? "selected" : ""));
            // close the drop
            hrc.Html.Append(DROPDOWN_TEMPLATE_ENDING);
        }

        private static string DROPDOWN_TEMPLATE =
            "\r\n<SELECT id={0} style=\"{1}; {2}\">";
        private static string OPTION_TEMPLATE =
            "\r\n<OPTION {1}>{0}</OPTION>";
        private static string DROPDOWN_TEMPLATE_ENDING =
            "\r\n</SELECT>\r\n";
        #endregion

        /// <summary>
        /// Render the first-order effects of dragging this object around
        /// </summary>
        /// <param name="ctx"></param>
        public override void RenderMove(DiagramRenderingContext ctx)
        {
            if(ctx.Type == DiagramRenderType.Graphics)
                RenderMove((Graphics)ctx.Context);
        }

		private void Render(Graphics gfx)
		{
			Render(gfx, Rectangle);
		}

		private void RenderMove(Graphics gfx)
		{
			Render(gfx, MovedRectangle);
		}

        private void Render(Graphics gfx, RectangleF rect)
        {
            // This brush is created for each draw and disposed at the end of the method.
            Brush ForeBrush = new SolidBrush(ForeColor);

            gfx.FillRectangle(Brushes.White, rect);

            DualRectangle deviceRect = DrawingFunctions.TransformRectangle(
                CoordinateSpace.Device,
                CoordinateSpace.World,
                rect,
                gfx);
            // The size is grown by one pixel so the sunken border's right and bottom edges fall
            // inside the box.
            Rectangle comboBoxBounds = deviceRect;
            // Grow the physical bounds by one unit to make room for the controls
            comboBoxBounds.Width += 1;
            comboBoxBounds.Height += 1;

            // Draw the combo box proper
            GraphicsState oldState  = gfx.Save();
            gfx.PageUnit = GraphicsUnit.Display;
            gfx.ResetTransform();
            gfx.FillRectangle(FillBrush,deviceRect);

            // Border
            ControlPaint.DrawBorder3D(gfx, comboBoxBounds, Border3DStyle.Sunken);
            Size borderSize = SystemInformation.Border3DSize;
            // Liquidize the fixed size of the thumb width in the drop-down
            int thumbWidth = SystemInformation.HorizontalScrollBarThumbWidth;
            // Inset the thumb position from the edge...
            Rectangle downArrowBounds = new Rectangle(
                comboBoxBounds.X + comboBoxBounds.Width - thumbWidth- borderSize.Width,
                comboBoxBounds.Y +  borderSize.Width, 
                thumbWidth, comboBoxBounds.Height - 2 * borderSize.Height);
            ControlPaint.DrawComboButton(gfx, downArrowBounds, ButtonState.Normal);
            gfx.Restore(oldState);

            // Only the first selected option is drawn. With no selection the box is left blank.
            SelectObject[] selected = SelectedObjects;
            SelectObject selection = (selected.Length > 0) ? selected[0] : null;
            // Draw a labeled selected item if there is one
            if(selection != null)
            {
                DualRectangle deviceLabelRect = new DualRectangle(
                    comboBoxBounds.X, comboBoxBounds.Y, 
                    comboBoxBounds.Width - thumbWidth, comboBoxBounds.Height);
                DualRectangle labelRect = 
                    DrawingFunctions.TransformRectangle(
                    CoordinateSpace.World, CoordinateSpace.Device,
                    deviceLabelRect,
                    gfx);
                // Set its height to that of the containing box's font's height
                labelRect.Height = ((DualSize)DrawingFunctions.MeasureString(gfx, "a", this.Font, 1)).Height;
                StringFormat labelStringFormat = new StringFormat();
                // Text that is too long is cut at a character boundary.
                labelStringFormat.Trimming = StringTrimming.Character;
                DrawingFunctions.DrawString(gfx, selection.TextValue,
                    this.Font,
                    ForeBrush,
                    labelRect,
                    labelStringFormat);
            }

            // clean up
            ForeBrush.Dispose();
        }
        #endregion

        #region Object Stuff

        public override bool AllowMultiple
        { get{ return false; } }


        /// <summary>
        /// The type name as it will appear in the XML encoding
        /// </summary>
        public override string TypeName
        {
            get
            {
                return "Quaratia:DiagramObject:ComboBox";
            }
        }
        #endregion
    }
    #endregion

    #region Hyperlink stuff
    public class Hyperlink : PlainTextObject
    {
        #region Construction
        public Hyperlink(PersistableDocument doc, Guid id): 
            base(doc, id)
        {}

        /// <summary>
        /// Link styling defaults (blue, underlined, no wrap) are applied only to new objects. The
        /// existing-ID constructor leaves these properties as the base sets them.
        /// </summary>
        public Hyperlink(PersistableDocument doc):
            base(doc)
        {
            ForeColor = Color.Blue;
            Wordwrap = false;
            Underline = true;
        }
        #endregion

        #region Rendering
        public override void Render(DiagramRenderingContext ctx)
        {
            // delegate to our parent the base-level rendering operations
            if(ctx.Type == DiagramRenderType.Graphics) 
                Render((Graphics)ctx.Context);
            else if(ctx.Type == DiagramRenderType.Html) 
                Render((HtmlRenderingContext)ctx.Context);

            base.Render(ctx);
        }

        #region HTML Rendering
        private void Render(HtmlRenderingContext hrc)
        {
            // This can differ from Diagram.CurrentScriptObjectId since this object can be a child of a ReferenceDiagramObject
            string myId = hrc.CurrentScriptObjectId;

            // link
            StringBuilder sb = hrc.Html;
            sb.AppendFormat(
                String.Format(
                LINK_TEMPLATE, // format string
                myId, // id
                GetBaseStyles(hrc.Parent), // style
                TextAsHtml, // contents
                GetFontStyles())); // font-specific stylings
        }

        /// <summary>
        /// {1} places the wrapping DIV. {3} carries the font styles on the link itself, so its
        /// colour and underline apply to the text.
        /// </summary>
        private static string LINK_TEMPLATE =
            "\r\n<DIV style=\"{1}\">\r\n<A id={0} href=\"#\" style=\"{3}\">{2}</A>\r\n</DIV>\r\n";
        #endregion

        /// <summary>
        /// Render the first-order effects of dragging this object around
        /// </summary>
        /// <param name="ctx"></param>
        public override void RenderMove(DiagramRenderingContext ctx)
        {
            if(ctx.Type == DiagramRenderType.Graphics)
                RenderMove((Graphics)ctx.Context);
        }

		private void Render(Graphics gfx)
		{
			Render(gfx, Rectangle);
		}

		private void RenderMove(Graphics gfx)
		{
			Render(gfx, MovedRectangle);
		}

        private void Render(Graphics gfx, RectangleF rect)
        {
        }
        #endregion

        public override string TypeName
        {
            get
            {
                return "Quaratia:DiagramObject:Hyperlink";
            }
        }
        /// <summary>
        /// The size is always fitted to the text. It cannot be turned off for this type.
        /// </summary>
        public override bool AutoSize
        {
            get
            {
                return true;
            }
        }
    }
    #endregion

    #region ImageBox stuff

    public class ImageBoxEdit: DocumentEdit
    {
        private Image _OldImage;
        private SizeF _OldSize;
        private string _OldExtension;
        private ImageBox _EditedObject;
        private Image _NewImage;
        private bool _AutoResize;
        private string _NewExtension;
        private SizeF _NewSize;
        private bool _WasRolledBack = false;
        
        /// <summary>
        /// Construct an edit that replaces the image of an image box
        /// </summary>
        public ImageBoxEdit(ImageBox ib, Image newImage, bool autoResize, string extension)
        {
            _EditedObject = ib;
            _OldImage = ib.DisplayedImage;
            _OldSize = ib.Size;
            _OldExtension = ib.ImageFileExtension;
            _NewImage = newImage;
            _AutoResize = autoResize;
            _NewExtension = extension;
        }

        public ImageBox EditedObject
        {
            get
            {
                return _EditedObject;
            }
        }

        /// <summary>
        /// The first commit sizes the box (auto-resizing if asked) and records the result in
        /// _NewSize. A redo after RollBack reapplies that recorded size instead of auto-resizing
        /// again, so undo and redo always land on the same bounds.
        /// </summary>
        public override void Commit()
        {
            if(_WasRolledBack)
            {
                _EditedObject.DisplayedImage = _NewImage;
                _EditedObject.ImageFileExtension = _NewExtension;
                _EditedObject.SetSize(_NewSize);
            }
            else
            {
                _EditedObject.DisplayedImage = _NewImage;
                _EditedObject.ImageFileExtension = _NewExtension;
                if(_AutoResize)
                    _EditedObject.AutoResize();
                _NewSize = _EditedObject.Size;
            }
            base.Commit();
        }

        public override void RollBack()
        {
            // Undo restores all three values together: picture, extension and size. The next
            // Commit then takes the replay branch.
            _EditedObject.DisplayedImage = _OldImage;
            _EditedObject.ImageFileExtension = _OldExtension;
            _EditedObject.SetSize(_OldSize);
            _WasRolledBack = true;
            base.RollBack();
        }
    }
    
    /// <summary>
    /// An image object for displaying a picture
    /// </summary>
    public class ImageBox: RectangularDiagramObject, IEditableObject
    {
        #region Ivars
        /// <summary>
        /// This single dialog is shared by every ImageBox. GetEditor reattaches the FileOk handler
        /// each time it is called.
        /// </summary>
        private static  OpenFileDialog _OpenDialog = new OpenFileDialog();
        private static ImageBox _OpenDialogOwner = null;
        private IDiagramEditor	_DiagramEditor;
        private Image _DisplayedImage = null;
        private string _ImageFileExtension = "";
        #endregion

        #region Contruction

        /// <summary>
        /// Create a new instance of this ImageBox from a specified document
        /// </summary>
        public ImageBox(PersistableDocument doc): 
            base(doc)
        {}

        /// <summary>
        /// Create a new instance of this ImageBox using an existing ID
        /// </summary>
        public ImageBox(PersistableDocument doc, Guid id):
            base(doc, id)
        {}
        #endregion

        #region Rendering
        /// <summary>
        /// Draw the full detail of the image box
        /// </summary>
        /// <param name="gfx"></param>
        public override void Render(DiagramRenderingContext ctx)
        {
            // delegate to our parent the base-level rendering operations
            if(ctx.Type == DiagramRenderType.Graphics) 
                Render((Graphics)ctx.Context);
            else if(ctx.Type == DiagramRenderType.Html) 
                Render((HtmlRenderingContext)ctx.Context);

            base.Render(ctx);
        }

        #region HTML Rendering
        private void Render(HtmlRenderingContext hrc)
        {
            // This can differ from Diagram.CurrentScriptObjectId since this object can be a child of a ReferenceDiagramObject
            string myId = hrc.CurrentScriptObjectId;

            // write it out... if we write a png, we want to use the filter method
            if (hrc.ImageFileExtension == ".png" || hrc.ImageFileExtension.Length == 0)
            {
                hrc.Html.Append(
                    String.Format(
                    FILTER_IMAGE_TEMPLATE, // format string
                    myId, // id
                    GetBaseStyles(hrc.Parent), // style
                    Rectangle.Width.ToString(CultureInfo.InvariantCulture) + "in", // width
                    Rectangle.Height.ToString(CultureInfo.InvariantCulture) + "in" // height
                    , GetImagePath(hrc.ResourcePath, myId, hrc.ImageFileExtension)));
            }
            else
            {
                hrc.Html.Append(
                    String.Format(
                    IMAGE_TEMPLATE, // format string
                    myId, // id
                    GetBaseStyles(hrc.Parent), // style
                    GetImagePath(hrc.ResourcePath, myId, hrc.ImageFileExtension)));
            }
        }

        /// <summary>
        /// A missing extension falls back to ".png", matching the filter branch above. For example,
        /// resourcePath "res", id "o1" and extension "" give res\o1.png.
        /// </summary>
        private string GetImagePath(string resourcePath, string id, string extension)
        {
            string path;
            if (extension.Length > 0)
                path = resourcePath + @"\" + id + extension;
            else
                path = resourcePath + @"\" + id + ".png";
            return path;
        }

        // FIX:  For some reason, IE renders a 1px border around the filtered images.  Add width/height attrs to help shrink-wrap
        private static string FILTER_IMAGE_TEMPLATE =
            "\r\n<span id={0} style=\"{1}\">\r\n<span style=\"position:absolute;left:0px;top:0px;width:{2};height:{3};\r\nfilter:progid:DXImageTransform.Microsoft.AlphaImageLoader(src='{4}',sizingMethod='scale');\r\n\"><img style=\"width:{2}; height:{3}; filter:progid:DXImageTransform.Microsoft.Alpha(opacity=0);\" \r\nsrc=\"{4}\" border=\"0\" alt=\"\"></span>\r\n</span>\r\n";
        private static string IMAGE_TEMPLATE =
            "\r\n<IMG id={0} src=\"{2}\" style=\"{1}\">\r\n";

        /// <summary>
        /// Return styles for this control, enclosing or overriding those of Base.  This method gets called for
        /// each of Page, Reference, and Container
        /// </summary>
        /// <returns></returns>
        public override string GetBaseStyles(DiagramObject parent)
        {
            // we get the bounding rectangle of the holder (registration is complicated)
            DualRectangle holder = new DualRectangle(0.0f, 0.0f, 1.0f, 1.0f);
            if(parent is ReferenceDiagramObject)
            {
                ReferenceDiagramObject rdo = (ReferenceDiagramObject)parent;
                // For a reference parent, the position is taken relative to the referenced
                // diagram's bounding box and then shifted to the parent's position.
                holder = rdo.ContainedReference.Diagram.DiagramObjects.BoundingRectangle;
            }
            
            string myPos = "position:absolute; left:{0}in; top:{1}in; width:{2}in; height:{3}in;";
            // A null parent means the box is placed at its own coordinates.
            return string.Format(CultureInfo.InvariantCulture,
                myPos,
                parent == null ? Rectangle.Left : Rectangle.Left - holder.Left + parent.Rectangle.Left,
                parent == null ? Rectangle.Top : Rectangle.Top - holder.Top + parent.Rectangle.Top,
                Rectangle.Width, Rectangle.Height);
        }
        #endregion

        /// <summary>
        /// Render the first-order effects of dragging this object around
        /// </summary>
        /// <param name="ctx"></param>
        public override void RenderMove(DiagramRenderingContext ctx)
        {
            if(ctx.Type == DiagramRenderType.Graphics)
                RenderMove((Graphics)ctx.Context);
        }

		private void Render(Graphics gfx)
		{
			Render(gfx, Rectangle);
		}

		private void RenderMove(Graphics gfx)
		{
			Render(gfx, MovedRectangle);
		}

        private void Render(Graphics gfx, RectangleF rect)
        {
            // With no image, a gray placeholder is drawn. Its outline is drawn in pixel units
            // under a reset transform, then the state is restored so later drawing is unaffected.
            if(_DisplayedImage == null)
            {
                DualRectangle deviceRect = DrawingFunctions.TransformRectangle(
                    CoordinateSpace.Device,
                    CoordinateSpace.World,
                    rect, gfx);
                GraphicsState oldState = gfx.Save();
                gfx.PageUnit = GraphicsUnit.Pixel;
                gfx.ResetTransform();
                gfx.DrawRectangle(Pens.Gray, deviceRect);
                gfx.FillRectangle(Brushes.Gray, deviceRect);
                gfx.Restore(oldState);
            }
            else
                gfx.DrawImage(_DisplayedImage, rect);
        }
        #endregion

        #region IEditableObject stuff
        /// <summary>
        /// Determine whether this object can enter editing mode
        /// </summary>
        public virtual bool CanEdit
        {
            get
            {
                // For this one, we can always edit to change the image
                return true;
            }
        }

        /// <summary>
        /// The type name as it will appear in the XML encoding
        /// </summary>
        public override string TypeName
        {
            get
            {
                return "Quaratia:DiagramObject:ImageBox";
            }
        }

        /// <summary>
        /// Allow the option of letting the user specify an arbitrary image
        /// </summary>
        /// <param name="diagEd">A diagram editor</param>
        /// <param name="mode">Editing mode</param>
        /// <returns>The image editing dialog</returns>
        public virtual object GetEditor(IDiagramEditor diagEd, out EditMode mode)
		{
			_DiagramEditor = diagEd;

			// always modal, handle this inside the dialog
			mode = EditMode.ModalDialog;

			_OpenDialog.Filter = "GIF and JPEG (*.gif,*.jpg)|*.gif;*.jpg|Bitmap (.bmp)|*.bmp|Windows Metafile (*.wmf)|*.wmf|XBM (*.xbm)|*.xbm|ART (*.art)|*.art|All files (*.*)|*.*";
            if(_OpenDialogOwner != null)
                _OpenDialog.FileOk -= new System.ComponentModel.CancelEventHandler(_OpenDialogOwner.Editor_FileOk);
            _OpenDialogOwner = this;
            _OpenDialog.FileOk += new System.ComponentModel.CancelEventHandler(this.Editor_FileOk);
			
			return _OpenDialog;
		}

        /// <summary>
        /// Once someone loads a file, we take the image and set three status parameters we need for serialization
        /// We also ask to resize to fit the new image.
        /// </summary>
        private void Editor_FileOk(object sender, CancelEventArgs e)
        {
            OpenFileDialog open = _OpenDialog;
            Image newImage = null;
            bool autoResize = false;
            string extension = "";
            try
            {
                // Try to load the image
                newImage = LoadImage(open.FileName, out extension);
                // The handler is detached once an image has loaded, so the shared dialog does not
                // call back into this box when another box reuses it.
                open.FileOk -= new System.ComponentModel.CancelEventHandler(this.Editor_FileOk);
            }
            catch
            {
                MessageBox.Show(String.Format("There was an error loading {0}.", open.FileName));
                return;
            }

            if(MessageBox.Show("Would you like to autosize to the image?",
                "Autosize",
                MessageBoxButtons.YesNo) == DialogResult.Yes)
                autoResize = true;

            // The change goes through the editor as an ImageBoxEdit so that it can be undone.
            ImageBoxEdit imageEdit = new ImageBoxEdit(this, newImage, autoResize, extension);
            _DiagramEditor.ApplyEdit(imageEdit);
        }

        public void AutoResize()
        {
            try
            {
                // Drawing in inches on a Graphics made from the image turns its pixel size into
                // document units, using the image's own resolution.
                Image i = _DisplayedImage;
                Rectangle rect = new Rectangle(0, 0, i.Width, i.Height);
                Graphics gfx = Graphics.FromImage(i);
                gfx.PageUnit = GraphicsUnit.Inch;
                DualRectangle autoSize = DrawingFunctions.TransformRectangle(
                    CoordinateSpace.World, CoordinateSpace.Device, 
                    rect, gfx);
                ResizeBox rb = ResizeBoxes[ResizeBoxPosition.BottomRight];
                // The bottom-right handle is moved by the difference between the image size and
                // the handle's current offset, so the box ends up matching the image.
                DualSize autoMove = autoSize.Size - rb.Offset;
                rb.MoveBox(autoMove, ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
                Resize();
            }
            catch
            {
                MessageBox.Show("This image could not be autosized.");
                // Ensure that we have NON-ZERO width/height
                if(Rectangle.Width == 0 || Rectangle.Height == 0)
                {
                    ResizeBox rb = ResizeBoxes[ResizeBoxPosition.BottomRight];
                    rb.MoveBox(new SizeF(0.5f, 0.5f), ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown);
                    Resize();
                }
            }
        }

        /// <summary>
        /// Load an image into an Image object
        /// </summary>
        /// <param name="filename">File name of image to load</param>
        /// <param name="extension">Extension of the newly loaded image</param>
        /// <returns>Image it loaded if possible, else null</returns>
        private Image LoadImage(string filename, out string extension)
        {
            Image image = null;
            extension = "";
            if (File.Exists(filename))
            {
                // Try the load...
                image  = Image.FromFile(filename);
                // The extension keeps its dot, for example "pic.gif" gives ".gif". A name whose
                // only dot is at position 0 gives no extension.
                int dot = filename.LastIndexOf(".");
                // Find the extension for writing out later
                if (dot > 0)
                    extension = filename.Substring(dot, filename.Length - dot);
            }
            return image;
        }

        /// <summary>
        /// Load an image and extension from persistence
        /// </summary>
        /// <param name="i"></param>
        /// <param name="extension"></param>
        public void LoadDisplayedImage(Image i, string extension)
        {
            _DisplayedImage = i;
            _ImageFileExtension = extension;
        }

        /// <summary>
        /// The actual drawn image box contents
        /// </summary>
        public Image DisplayedImage
        {
            get
            {
                return _DisplayedImage;
            }
            set
            {
                _DisplayedImage = value;
            }
        }

        /// <summary>
        /// The extension of the file it was loaded from
        /// </summary>
        public string ImageFileExtension
        {
            get
            {
                return _ImageFileExtension;
            }
            set
            {
                _ImageFileExtension = value;
            }
        }

        #endregion

        #region Copying
        /// <summary>
        /// Copy this element as another one, using a new document.
        /// </summary>
        /// <param name="newDoc">User sets this to the target document.  
        /// Kind of redundant, but fewer constructors</param>
        /// <returns>A copy of this element using the new document</returns>
        public override DiagramObject Copy(PersistableDocument newDoc)
        {
            ImageBox copy = (ImageBox)base.Copy(newDoc);
            copy._DisplayedImage = DisplayedImage;
            copy._ImageFileExtension = ImageFileExtension;
            return copy;
        }
        #endregion

        #region Save and Load
        public override TextEditCapabilities TextEditCapabilities
        {
            get
            {
                return TextEditCapabilities.None;
            }
        }

        public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
        {
            base.Save(ctx);
            if(_DisplayedImage != null)
            {
                MemoryStream buffer = new MemoryStream();
                // GDI+ has this wierd array of assumptions (not all for every PNG loaded):
                // 1. All PNG's should be opened as 32bpp Format32bppArgb
                // 2. All PGN's should be saved as 24 bit PNG
                // This is called from jpg and wmf loads too in addition to the memorybmp case
                // Thanks GDI+!
                if(_DisplayedImage.RawFormat.Equals(ImageFormat.MemoryBmp))
                    _DisplayedImage.Save(buffer, ImageFormat.Png);
                else
                    _DisplayedImage.Save(buffer, _DisplayedImage.RawFormat);

                // The extension is written only together with the image. A box with no image saves
                // neither entry.
                ctx.SaveEntry("displayed-image", 
                    new BinaryData(buffer, ctx.DocumentContext));
                ctx.SaveEntry("image-extension",
                    new Scalar(_ImageFileExtension, ctx.DocumentContext));
            }
        }

        public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
        {
            base.Load(ctx);
            // Both entries are optional. A box saved without an image loads with a null image and
            // keeps its empty extension.
            if(ctx.GetEntry("displayed-image") != null)
                _DisplayedImage = Image.FromStream(((BinaryData)ctx.GetEntry("displayed-image")).Data);
            if(ctx.GetEntry("image-extension") != null)
                _ImageFileExtension = (string) ((Scalar)ctx.GetEntry("image-extension")).Value;
        }

        #endregion
    }
    #endregion
}
