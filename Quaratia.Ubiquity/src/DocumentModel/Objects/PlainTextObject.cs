/*
 * Serves as the base for diagram objects that show a single plain string in one font, colour and
 * horizontal alignment. It draws the text inside its rectangle, emits it as escaped HTML with
 * inline CSS font styles, and copies, saves and loads the text and the word-wrap flag. In-place
 * editing uses one static panel and text box shared by every instance. GetEditor loads the box
 * from the object and hooks handlers that refit the panel as the text or alignment changes. Once
 * the panel is hidden after having been shown, SaveEditorChanges wraps the box's text and
 * formatting into an undoable edit, passes it to the diagram editor and unhooks the handlers.
 */
#region Using Directives

using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Globalization;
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
    public abstract class PlainTextObject : TextObject
    {
        /// <summary>
        /// An undoable text edit. It keeps the object's text from when it was built and the text
        /// box's text, and passes the box's formatting to the base edit as a table. Commit and
        /// RollBack set one text or the other and, for auto-sized objects, refit the size to it.
        /// </summary>
        protected class PlainTextObjectEdit : DiagramObjectEdit
        {
            private PlainTextObject _EditedObject;
            private string _OldText;
            private string _NewText;

            public PlainTextObjectEdit(PlainTextObject pto, ControlledTextBox b)
                : base(pto, GetTextBoxPropertiesHashtable(b))
            {
                _EditedObject = pto;
                _OldText = pto.Text;
                _NewText = b.Text;

                // Runs before Commit has changed the text, so this refit measures the object's
                // current text.
                if (pto.AutoSize) pto.ResetSize();
            }

            /// <summary>
            /// The font size is read in points, whatever unit the box's font was created in.
            /// </summary>
            private static Hashtable GetTextBoxPropertiesHashtable(ControlledTextBox b)
            {
                Hashtable ht = new Hashtable();

                Font f = b.Font;
                ht["Bold"] = f.Bold;
                ht["Italic"] = f.Italic;
                ht["Underline"] = f.Underline;
                ht["FontName"] = f.FontFamily.Name;
                ht["FontSize"] = f.SizeInPoints;
                ht["ForeColor"] = b.ForeColor;
                ht["FillColor"] = b.FillColor;
                ht["HorizontalAlignment"] = b.HorizontalAlignment;

                return ht;
            }

            public override void Commit()
            {
                // The text is set before ResetSize because the size is measured from Text.
                _EditedObject.Text = _NewText;
                if (_EditedObject.AutoSize) _EditedObject.ResetSize();
                base.Commit();
            }

            public override void RollBack()
            {
                _EditedObject.Text = _OldText;
                if (_EditedObject.AutoSize) _EditedObject.ResetSize();
                base.RollBack();
            }
        }

        /// <summary>
        /// Static, so one panel and one text box serve every plain text object. Each GetEditor call
        /// refills them and re-hooks their events for the object being edited.
        /// </summary>
        static ControlledPanel _CONTAINING_PANEL = new ControlledPanel();
        static ControlledTextBox _TEXT_EDITOR = new ControlledTextBox();

        /// <summary>
        /// Set by GetEditor. UpdateEditorLocAndSize and SaveEditorChanges use it, so they rely on
        /// GetEditor having run first.
        /// </summary>
        private IDiagramEditor _DiagramEditor;

        #region Text Object Subclass Members

        #region Text Members

        public PlainTextObject(PersistableDocument doc) : base(doc)
        {
        }

        public PlainTextObject(PersistableDocument doc, Guid id) : base(doc, id)
        {
        }

        /// <summary>
        /// Starts empty rather than null, so the Length checks in sizing and the Replace chain in
        /// TextAsHtml work before any text is set.
        /// </summary>
        private string _Text = "";
        public string Text
        {
            get { return _Text; }
            set { _Text = value; }
        }

        private bool _Wordwrap = true;
        public virtual bool Wordwrap
        {
            get { return _Wordwrap; }
            set { _Wordwrap = value; }
        }

        /// <summary>
        /// The ampersand is escaped first; otherwise the entities added afterwards would be escaped
        /// again, and "&lt;" would end up as "&amp;amp;lt;". Braces are doubled so the result can
        /// sit inside a composite format string, as Button's AppendFormat does. Example: a{b&lt;c
        /// becomes a{{b&amp;lt;c.
        /// </summary>
        public string TextAsHtml
        {
            get
            {
                // Spaces are replaced twice because one pass takes them in non-overlapping pairs:
                // five spaces become "&nbsp; &nbsp;  ", and the second pass turns the last pair
                // into "&nbsp; ".
                return Text.Replace("&", "&amp;")
                    .Replace("<", "&lt;")
                    .Replace(">", "&gt;")
                    .Replace("\"", "&quot;")
                    .Replace("  ", "&nbsp; ")
                    .Replace("  ", "&nbsp; ")
                    .Replace("{", "{{")
                    .Replace("}", "}}");
            }
        }

        public string GetTextSpan()
        {
            return string.Format(@"
<SPAN style=""{1}"">{0}</SPAN>", TextAsHtml, GetFontStyles());
        }

        public string GetFontStyles()
        {
            // The invariant culture writes a fractional size such as 10.5 with a point, as CSS
            // needs, rather than with a culture's comma.
            return string.Format(CultureInfo.InvariantCulture,
                @"font-family:'{0}'; font-size: {1}pt; color:{2}; font-style:{3}; font-weight:{4}; text-decoration:{5}",
                Font.FontFamily.Name,
                Font.SizeInPoints,
                GetHexRgbValue(ForeColor),
                Font.Italic ? "italic" : "normal",
                Font.Bold ? "bold" : "normal",
                Font.Underline ? "underline" : "none"
            );
        }

        private string GetHexRgbValue(Color color)
        {
            // Only the red, green and blue bytes are written and alpha is dropped:
            // Color.FromArgb(255, 128, 0) gives #FF8000.
            return string.Format("#{0:X2}{1:X2}{2:X2}", color.R, color.G, color.B);
        }

        /// <summary>
        /// Picks the drawing path from the context type. The HTML path adds nothing at this level,
        /// and the base render always follows.
        /// </summary>
        public override void Render(DiagramRenderingContext ctx)
        {
            if (ctx.Type == DiagramRenderType.Graphics)
                Render((Graphics)ctx.Context);
            else if (ctx.Type == DiagramRenderType.Html)
                Render((HtmlRenderingContext)ctx.Context);

            base.Render(ctx);
        }

        private void Render(HtmlRenderingContext hrc)
        {   
        }
        
        /// <summary>
        /// During a move only the Graphics case draws, and the base is not called.
        /// </summary>
        public override void RenderMove(DiagramRenderingContext ctx)
        {
            if (ctx.Type == DiagramRenderType.Graphics)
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

        private void Render(Graphics gfx,  RectangleF rect)
        {   
            // The text area is first fitted to the measured text height and placed by
            // GetAlignedRectangle.
            DualRectangle textRect = GetTextRectangle(gfx);
            DualRectangle alignedRect = GetAlignedRectangle(gfx, textRect, Text, Font);

            // A copy: under Mono GenericTypographic is one shared instance, which other callers
            // (text boxes, the rich-text layout) would then use with these flags.
            StringFormat alignFormat = (StringFormat)StringFormat.GenericTypographic.Clone();
            // Character trimming cuts overflowing text at a character, and LineLimit keeps GDI+
            // from drawing a last line that would be only partly visible.
            alignFormat.Alignment = HorizontalAlignment;
            alignFormat.Trimming = StringTrimming.Character;
            alignFormat.FormatFlags |= StringFormatFlags.LineLimit;

            DrawingFunctions.DrawString(gfx, Text, Font, new SolidBrush(ForeColor), alignedRect, alignFormat);
        }

        /// <summary>
        /// Adds this class's fields to the copy the base makes for the new document.
        /// </summary>
        public override DiagramObject Copy(PersistableDocument newDoc)
        {
            PlainTextObject pto = (PlainTextObject)base.Copy(newDoc);
            pto.HorizontalAlignment = HorizontalAlignment;
            pto.Text = Text;
            pto.Wordwrap = Wordwrap;
            return pto;
        }

        /// <summary>
        /// Word wrap is stored through bool.ToString, that is, as "True" or "False".
        /// </summary>
        public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
        {
            base.Save(ctx);
            ctx.SaveEntry("text-value", new Scalar(_Text, ctx.DocumentContext));
            ctx.SaveEntry("wordwrap", new Scalar(_Wordwrap.ToString(), ctx.DocumentContext));
        }

        public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
        {
            base.Load(ctx);
            _Text = (string)((Scalar)ctx.GetEntry("text-value")).Value;
            // Only the exact string "False" reads as false; anything else, even "false", turns
            // word wrap on.
            _Wordwrap = ((Scalar)ctx.GetEntry("wordwrap")).Value.Equals("False") ? false : true;
        }

        #endregion Text Members

        #endregion Text Object Subclass Members

        #region Rendering Helper Methods

        public override DualRectangle GetTextRectangle(Graphics gfx)
        {
            return Rectangle;
        }

        public override DualRectangle GetTextEditorRectangle(Graphics gfx)
        {
            return GetTextRectangle(gfx);
        }

        /// <summary>
        /// With wrapping on, the text is measured at the text rectangle's width truncated to whole
        /// units, so the height counts the wrapped lines. Empty or unwrapped text is measured as
        /// the single letter "a", which gives one line's height.
        /// </summary>
        protected virtual DualSize GetTextSize(Graphics gfx)
        {
            DualRectangle textBounds = GetTextRectangle(gfx);
            DualSize stringSize = DualSize.Empty;
            string text = Text;
            
            if (text.Length > 0 && Wordwrap) stringSize = DrawingFunctions.MeasureString(gfx, text, Font, (int)textBounds.Width);
            else stringSize = DrawingFunctions.MeasureString(gfx, "a", Font, (int)textBounds.Width);

            return stringSize;
        }

        /// <summary>
        /// Measures like GetTextSize but with the given text and font, so the editor can measure
        /// what is typed in the box's font. The width is then forced to the target's full width and
        /// the height is clamped to it. In a 100 by 40 target, a measured height of 60 gives 100 by
        /// 40, and a height of 15 gives 100 by 15, placed by GetAlignedLocation.
        /// </summary>
        protected DualRectangle GetAlignedRectangle(Graphics gfx, DualRectangle targetRect, string text, Font f)
        {
            DualRectangle textBounds = targetRect;
            DualSize stringSize = DualSize.Empty;

            if (text.Length > 0 && Wordwrap) stringSize = DrawingFunctions.MeasureString(gfx, text, f, (int)textBounds.Width);
            else stringSize = DrawingFunctions.MeasureString(gfx, "a", f, (int)textBounds.Width);

            // Taking the full width leaves horizontal placement to the StringFormat alignment used
            // when drawing.
            stringSize.Width = textBounds.Width;

            DualPoint starting = GetAlignedLocation(targetRect, stringSize);
            DualSize textSize = new DualSize(Math.Min(stringSize.Width, targetRect.Width), Math.Min(stringSize.Height, targetRect.Height));

            return new DualRectangle(starting, textSize);
        }

        #endregion Rendering Helper Methods

        #region Editing... Methods

        /// <summary>
        /// Sizes and places the shared panel to fit the box's current text in its current font,
        /// converted to device pixels through the diagram editor's transform. The height grows with
        /// wrapped lines, up to the editor rectangle's height.
        /// </summary>
        private void UpdateEditorLocAndSize()
        {
            ControlledTextBox b = _TEXT_EDITOR;
            Panel p = _CONTAINING_PANEL;

            Graphics gfx = p.CreateGraphics();
            _DiagramEditor.ApplyCurrentTransform(gfx);
            DualRectangle location = GetAlignedRectangle(gfx, GetTextEditorRectangle(gfx), b.Text, b.Font);
            Rectangle borderBounds = (Rectangle)DrawingFunctions.TransformRectangle(CoordinateSpace.Device, CoordinateSpace.World, location, gfx);
            p.Left = borderBounds.X;
            p.Top = borderBounds.Y;
            p.Width = borderBounds.Width;
            p.Height = borderBounds.Height;
            gfx.Dispose();
        }

        public override object GetEditor(IDiagramEditor diagEd, out EditMode mode)
        {
            ControlledTextBox b = _TEXT_EDITOR;
            Panel p = _CONTAINING_PANEL;

            _DiagramEditor = diagEd;
            Graphics gfx = b.CreateGraphics();
            _DiagramEditor.ApplyCurrentTransform(gfx);

            b.Dock = DockStyle.Fill;
            b.Visible = true;

            // The panel is shared, so the box is added and the focus handler hooked only on the
            // first call. The handler touches only the static box, so it serves every later object
            // too.
            if (!p.Controls.Contains(b))
            {
                p.GotFocus += new EventHandler(ContainingPanel_GotFocus);
                p.Controls.Add(b);
            }

            b.Text = Text;
            // Selecting all makes the first keystroke replace the existing text.
            b.SelectAll();
            b.BorderStyle = BorderStyle.None;
            b.ScrollBars = ScrollBars.None;

            b.Font = Font;
            b.ForeColor = ForeColor;
            b.FillColor = FillColor;
            b.HorizontalAlignment = HorizontalAlignment;
            b.WordWrap = Wordwrap;
            // Multiline is on only with word wrap, so an unwrapped object is edited on one line.
            b.Multiline = Wordwrap;

            b.Capabilities = TextEditCapabilities;

            // Runs after the text and font are set, since the panel is measured from them.
            UpdateEditorLocAndSize();

            b.HideSelection = false;
            
            //in sync with diagram editor
            b.HorizontalAlignmentChanged += new EventHandler(Editor_HorizontalAlignmentChanged);
            // SaveEditorChanges removes these handlers with new delegates. That works because
            // delegates with the same target and method compare equal.
            b.TextChanged += new EventHandler(Editor_TextChanged);
            p.VisibleChanged += new EventHandler(Editor_VisibleChanged);

            mode = EditMode.InPlace;
            return p;
        }

        /// <summary>
        /// Stops a hide that happens before the panel was ever shown from saving. SaveEditorChanges
        /// clears it for the next session.
        /// </summary>
        private bool _HasBeenVisible = false;

        /// <summary>
        /// Sequence: showing the panel sets the flag, the next hide saves once, and the save clears
        /// the flag and unhooks this handler.
        /// </summary>
        private void Editor_VisibleChanged(object sender, EventArgs e)
        {
            Panel p = (Panel)sender;
            if (p.Visible) _HasBeenVisible = true;
            if (!p.Visible && _HasBeenVisible) SaveEditorChanges();
        }

        private void ContainingPanel_GotFocus(object sender, EventArgs e)
        {
            _TEXT_EDITOR.Focus();
        }

        private void Editor_TextChanged(object sender, EventArgs e)
        {
            UpdateEditorLocAndSize();
        }

        /// <summary>
        /// The edit is built while the box still holds the typed text and formatting, then applied
        /// through the diagram editor. The handlers are unhooked and the box hidden only
        /// afterwards.
        /// </summary>
        public virtual void SaveEditorChanges()
        {
            Panel p = _CONTAINING_PANEL;
            ControlledTextBox b = _TEXT_EDITOR;

            PlainTextObjectEdit pte = new PlainTextObjectEdit(this, b);
            _DiagramEditor.ApplyEdit(pte);

            p.VisibleChanged -= new EventHandler(Editor_VisibleChanged);
            b.TextChanged -= new EventHandler(Editor_TextChanged);
            b.HorizontalAlignmentChanged -= new EventHandler(Editor_HorizontalAlignmentChanged);
            b.Visible = false;
            _HasBeenVisible = false;
        }

        #endregion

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
                    TextEditCapabilities.HorizontalAlignCenter |
                    TextEditCapabilities.HorizontalAlignRight; ;
            }
        }

        /// <summary>
        /// Only the height follows the text: it comes from GetTextSize on a box graphics set to
        /// inches, while the width stays the current rectangle width.
        /// </summary>
        protected override DualSize GetAutoSize(float width)
        {
            ControlledTextBox b = _TEXT_EDITOR;
            
            Graphics gfx = b.CreateGraphics();
            gfx.PageUnit = GraphicsUnit.Inch;          
            
            DualRectangle rect = Rectangle;
            DualSize resultSize = GetTextSize(gfx);
            resultSize.Width = rect.Width;
            gfx.Dispose();
            return resultSize;
        }

        /// <summary>
        /// Measures the required size and applies it through SetSize. The fixed-width rectangle
        /// only supplies the width argument.
        /// </summary>
        public override void ResetSize()
        {
            ControlledTextBox b = _TEXT_EDITOR;

            Graphics gfx = b.CreateGraphics();
            gfx.PageUnit = GraphicsUnit.Inch;          
            
            DualRectangle fixedWidthRect = GetTextRectangle(gfx);
            DualSize requiredSize = GetAutoSize(fixedWidthRect.Width);

            SetSize(requiredSize);

            gfx.Dispose();
        }

        private void Editor_HorizontalAlignmentChanged(object sender, System.EventArgs e)
        {
            UpdateEditorLocAndSize();
        }
    }
}
