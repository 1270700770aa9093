/*
 * Presents a diagram object as a push button with its text on it. On screen, Render paints a
 * standard Windows Forms button face over the object's rectangle and then calls the base render,
 * which draws the text on top. For HTML it appends a submit input holding the escaped text and
 * inline font styles. While the object is being moved, only the bare button face is drawn, at the
 * moved rectangle.
 */
#region Using Directives

using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Text;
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
    public class Button : PlainTextObject
    {
        /// <summary>
        /// New buttons centre their text both ways and do not wrap it.
        /// </summary>
        public Button(PersistableDocument doc) : base(doc)
        {
            HorizontalAlignment = StringAlignment.Center;
            VerticalAlignment = StringAlignment.Center;
            Wordwrap = false;
        }

        /// <summary>
        /// Applies no defaults, so word wrap stays at the PlainTextObject default of true unless it
        /// is set later.
        /// </summary>
        public Button(PersistableDocument doc, Guid id) : base(doc, id)
        {
        }
        
        #region Rendering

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
            StringBuilder sb = hrc.Html;

            const string BUTTON = @"
<INPUT id={0} type=submit value=""{2}"" style=""{1}; {3}"">
";
            // The placeholders are {0} the script object id, {1} the base styles, {2} the text and
            // {3} the font styles. AppendFormat parses the formatted result again, which turns the
            // doubled braces from TextAsHtml back into single ones.
            sb.AppendFormat(string.Format(BUTTON, hrc.CurrentScriptObjectId, GetBaseStyles(hrc.Parent), TextAsHtml, GetFontStyles()));
        }

        #region Render Move Methods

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

        private void Render(Graphics gfx, RectangleF rect)
        {
            // The world-space rectangle is converted to device pixels, which is the space the
            // button is drawn in once the transform is reset below.
            DualRectangle deviceRectangle = DrawingFunctions.TransformRectangle(CoordinateSpace.Device, CoordinateSpace.World, rect, gfx);
            Rectangle buttonRect = (Rectangle)deviceRectangle;
            buttonRect.Width++;
            buttonRect.Height++;

            // The transform and page unit are cleared so DrawButton works in raw pixels, then
            // restored so the base text drawing still uses the diagram's transform.
            GraphicsState gs = gfx.Save();
            gfx.ResetTransform();
            gfx.PageUnit = GraphicsUnit.Display;
            gfx.PageScale = 1;
            ControlPaint.DrawButton(gfx, buttonRect, ButtonState.Normal);
            gfx.Restore(gs);
        }

        #endregion

        #endregion

        #region Editing

        public override bool CanEdit
        {
            get { return true; }
        }

        #endregion

        public override string TypeName
        {
            get { return "Quaratia:DiagramObject:Button"; }
        }
    }
}
