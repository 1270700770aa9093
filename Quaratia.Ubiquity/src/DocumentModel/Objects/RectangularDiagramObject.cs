/*
 * Gives diagram objects a rectangular shape, managed through eight resize boxes placed at the
 * corners and edge midpoints. The rectangle is read from the boxes: its size is the BottomRight
 * box's Offset, measured from Location. Each box's Move event runs ProcessResizeBoxMove. That
 * method applies the dragged box's MovementOffset to the edges it controls, then gives every other
 * box a MovementOffset that puts it on the new outline. MovedRectangle turns those pending offsets
 * into a preview rectangle, which RenderMove draws while a drag is under way.
 */
using System;
using System.Drawing;

using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
    public abstract class RectangularDiagramObject : DiagramObject
    {
        /// <summary>
        /// Sets the MovementOffset that moves a box from its current Offset to its slot on rect: a
        /// corner, or an edge midpoint taken from hCenter or vCenter. For example, with rect
        /// (0,0,120,50) and a Right box at Offset (100,25), the target is (120,25), so the offset
        /// is (20,0).
        /// </summary>
        protected void SetMovementOffset(ResizeBox box, RectangleF rect) {
            float vCenter = (rect.Bottom + rect.Top) / 2.0f;
            float hCenter = (rect.Right + rect.Left) / 2.0f;
            switch (box.Position) {
                case ResizeBoxPosition.Bottom:
                    box.MovementOffset = new DualSize(hCenter, rect.Bottom) - box.Offset;
                    break;
                case ResizeBoxPosition.BottomLeft:
                    box.MovementOffset = new DualSize(rect.Left, rect.Bottom) - box.Offset;
                    break;
                case ResizeBoxPosition.BottomRight:
                    box.MovementOffset = new DualSize(rect.Right, rect.Bottom) - box.Offset;
                    break;
                case ResizeBoxPosition.Left:
                    box.MovementOffset = new DualSize(rect.Left, vCenter) - box.Offset;
                    break;
                case ResizeBoxPosition.Right:
                    box.MovementOffset = new DualSize(rect.Right, vCenter) - box.Offset;
                    break;
                case ResizeBoxPosition.Top:
                    box.MovementOffset = new DualSize(hCenter, rect.Top) - box.Offset;
                    break;
                case ResizeBoxPosition.TopLeft:
                    box.MovementOffset = new DualSize(rect.Left, rect.Top) - box.Offset;
                    break;
                case ResizeBoxPosition.TopRight:
                    box.MovementOffset = new DualSize(rect.Right, rect.Top) - box.Offset;
                    break;
            }
        }

        /// <summary>
        /// Corner boxes may move on both axes, plus one diagonal freedom each; edge boxes may move
        /// on a single axis. Handlers are attached only after all eight boxes exist, so each box
        /// gets exactly one subscription.
        /// </summary>
        public RectangularDiagramObject(PersistableDocument doc) : base(doc) {
            AddResizeBox(new ResizeBox(doc, ResizeBoxPosition.TopLeft, ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown | ResizeBoxMovementFreedom.UpLeft));
            AddResizeBox(new ResizeBox(doc, ResizeBoxPosition.Top, ResizeBoxMovementFreedom.UpDown));
            AddResizeBox(new ResizeBox(doc, ResizeBoxPosition.TopRight, ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown | ResizeBoxMovementFreedom.UpRight));
            AddResizeBox(new ResizeBox(doc, ResizeBoxPosition.Left, ResizeBoxMovementFreedom.LeftRight));
            AddResizeBox(new ResizeBox(doc, ResizeBoxPosition.Right, ResizeBoxMovementFreedom.LeftRight));
            AddResizeBox(new ResizeBox(doc, ResizeBoxPosition.BottomLeft, ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown | ResizeBoxMovementFreedom.DownLeft));
            AddResizeBox(new ResizeBox(doc, ResizeBoxPosition.Bottom, ResizeBoxMovementFreedom.UpDown));
            AddResizeBox(new ResizeBox(doc, ResizeBoxPosition.BottomRight, ResizeBoxMovementFreedom.LeftRight | ResizeBoxMovementFreedom.UpDown | ResizeBoxMovementFreedom.DownRight));

            AddResizeBoxEvents();
        }

        /// <summary>
        /// Adds no boxes and no handlers. When the object is loaded, Load attaches the handlers
        /// after base.Load has run.
        /// </summary>
        public RectangularDiagramObject(PersistableDocument doc, Guid id) : base(doc, id) {
        }

        /// <summary>
        /// The preview corners are the TopLeft and BottomRight boxes' Offset plus MovementOffset,
        /// so the preview moves on both corners. The top-left corner is shifted from Location, and
        /// the size is the difference between the two corners.
        /// </summary>
        public override DualRectangle MovedRectangle {
            get {
                RectangleF rect = RectangleF.Empty;

                ResizeBox startBox = ResizeBoxes[ResizeBoxPosition.TopLeft];
                ResizeBox endBox = ResizeBoxes[ResizeBoxPosition.BottomRight];

                rect.Location = DrawingFunctions.OffsetPoint(Location, (SizeF)(startBox.MovementOffset + startBox.Offset));
                rect.Size = (SizeF)(endBox.MovementOffset + endBox.Offset - startBox.MovementOffset - startBox.Offset);

                return (DualRectangle)rect;

            }
        }

        /// <summary>
        /// The copy's boxes are subscribed to the copy's own handler, so dragging them reshapes the
        /// copy rather than this object.
        /// </summary>
        public override DiagramObject Copy(PersistableDocument newDoc) {
            RectangularDiagramObject result = (RectangularDiagramObject)base.Copy (newDoc);
            foreach (ResizeBox box in result.ResizeBoxes)
                box.Move += new EventHandler(result.ResizeBox_Move);
            return result;
        }
 
        /// <summary>
        /// Assumes the BottomRight box's Offset, measured from Location, equals the object's size.
        /// </summary>
        public override DualRectangle Rectangle {
            get {
                ResizeBox endBox = ResizeBoxes[ResizeBoxPosition.BottomRight];
                return new DualRectangle(Location, (SizeF)endBox.Offset);
            }
        }

        /// <summary>
        /// Moves the BottomRight box by the difference between the requested size and the current
        /// size, on both axes. For example, going from 100x50 to 120x40 moves it by (20,-10).
        /// Resize() then runs.
        /// </summary>
        public virtual void SetSize(DualSize s) {
            DualSize currentSize = (DualSize)Size;
            ResizeBox endBox = ResizeBoxes[ResizeBoxPosition.BottomRight];
            endBox.MoveBox((SizeF)(new DualSize(s.Width - currentSize.Width,s.Height - currentSize.Height)),ResizeBoxMovementFreedom.UpDown | ResizeBoxMovementFreedom.LeftRight);
            Resize();
       }

        public override DualRectangle BoundingRectangle {
            get { return Rectangle; }
        }

        /// <summary>
        /// Returns true whenever the two rectangles overlap or touch, not only when this one lies
        /// fully inside rect. The test rejects only when one rectangle lies entirely to a side of
        /// the other.
        /// </summary>
        public override bool IsInsideRectangle(RectangleF rect) {
            RectangleF myRect = (RectangleF)Rectangle;
            // cheapo collision test
            if(myRect.Right < rect.Left || myRect.Left > rect.Right || myRect.Bottom < rect.Top || myRect.Top > rect.Bottom)
                return false;
            else
                return true;
        }

        /// <summary>
        /// Edges are inclusive, so a point on the border counts as a hit.
        /// </summary>
        public override bool IsAtPoint(PointF point) {
            RectangleF myRect = (RectangleF)Rectangle;
            return (point.X >= myRect.Left && point.X <= myRect.Right && point.Y >= myRect.Top && point.Y <= myRect.Bottom);
        }

        /// <summary>
        /// Works in local coordinates, with the origin at Location and the current Size. Edges on
        /// the left or top move the origin and shrink the extent by the same amount, so the
        /// opposite edge stays put. For example, with Size 100x50, the Left box moved by -20 gives
        /// X=-20 and Width=120, so the right edge stays at 100. The moved box keeps its own offset,
        /// and every other box is re-aimed at the new rectangle.
        /// </summary>
        protected virtual void ProcessResizeBoxMove(ResizeBox box) {
            DualRectangle rect = new DualRectangle(new PointF(0,0),Size);

            switch(box.Position) {
                case ResizeBoxPosition.Bottom:
                    rect.Height += box.MovementOffset.Height;
                    break;
                case ResizeBoxPosition.BottomLeft:
                    rect.Height += box.MovementOffset.Height;
                    rect.X += box.MovementOffset.Width;
                    rect.Width -= box.MovementOffset.Width;
                    break;
                case ResizeBoxPosition.BottomRight:
                    rect.Size += box.MovementOffset;
                    break;
                case ResizeBoxPosition.Left:
                    rect.X += box.MovementOffset.Width;
                    rect.Width -= box.MovementOffset.Width;
                    break;
                case ResizeBoxPosition.Right:
                    rect.Width += box.MovementOffset.Width;
                    break;
                case ResizeBoxPosition.Top:
                    rect.Y += box.MovementOffset.Height;
                    rect.Height -= box.MovementOffset.Height;
                    break;
                case ResizeBoxPosition.TopLeft:
                    rect.Y += box.MovementOffset.Height;
                    rect.Height -= box.MovementOffset.Height;
                    rect.X += box.MovementOffset.Width;
                    rect.Width -= box.MovementOffset.Width;
                    break;
                case ResizeBoxPosition.TopRight:
                    rect.Y += box.MovementOffset.Height;
                    rect.Height -= box.MovementOffset.Height;
                    rect.Width += box.MovementOffset.Width;
                    break;
            }

            // Skips the dragged box so that the offset set by the drag itself is not overwritten.
            foreach (ResizeBox b in ResizeBoxes) {
                if(b != box) 
                    SetMovementOffset(b,(RectangleF)rect);
            }
        }

        private void ResizeBox_Move(object sender, EventArgs e) {
            ProcessResizeBoxMove((ResizeBox)sender);
        }

        /// <summary>
        /// Needed both after construction and after loading; the id constructor does not attach
        /// handlers itself.
        /// </summary>
        private void AddResizeBoxEvents() {
            foreach (ResizeBox box in ResizeBoxes) {
                box.Move += new EventHandler(ResizeBox_Move);
            }
       }

        public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx) {
            base.Load (ctx);
            AddResizeBoxEvents();
        }


        /// <summary>
        /// Shared by all instances: a forward-diagonal hatch in semi-transparent green (alpha 175)
        /// for template masks, and in pink for reference masks, over a transparent background.
        /// </summary>
        private static Brush _TemplateMaskBrush = new System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.ForwardDiagonal, Color.FromArgb(175,Color.LightGreen), Color.Transparent);
        private static Brush _ReferenceMaskBrush = new System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.ForwardDiagonal, Color.FromArgb(175,Color.LightPink), Color.Transparent);

        /// <summary>
        /// Width 0 gives a hairline outline, one device pixel wide, at any zoom.
        /// </summary>
        private static Pen _TemplateMaskPen = new Pen(_TemplateMaskBrush, 0.0F);
        private static Pen _ReferenceMaskPen = new Pen(_ReferenceMaskBrush, 0.0F);

        private void ApplyReferenceMask(System.Drawing.Graphics gfx, DualRectangle r) {
            gfx.FillRectangle(_ReferenceMaskBrush,(RectangleF)r);
            gfx.DrawRectangle(_ReferenceMaskPen,r.X,r.Y,r.Width,r.Height);
        }
        private void ApplyTemplateMask(System.Drawing.Graphics gfx, DualRectangle r) {
            gfx.FillRectangle(_TemplateMaskBrush,(RectangleF)r);
            gfx.DrawRectangle(_TemplateMaskPen,r.X,r.Y,r.Width,r.Height);
        }

        /// <summary>
        /// Draws the border first, then lays a hatched mask over it when the reference or template
        /// mode and its matching mask flag are both set. The HTML path uses a renderer with an
        /// empty body.
        /// </summary>
        public override void Render(DiagramRenderingContext ctx) {
            if(ctx.Type == DiagramRenderType.Graphics) {
                System.Drawing.Graphics gfx = (System.Drawing.Graphics)ctx.Context;
                Render(gfx);
                if(ctx.ReferenceMode && ctx.MaskReferenceObjects) ApplyReferenceMask(gfx,Rectangle);
                if(ctx.TemplateMode && ctx.MaskFixedObjects) ApplyTemplateMask(gfx,Rectangle);
            }
            else if(ctx.Type == DiagramRenderType.Html) Render((HtmlRenderingContext)ctx.Context);
        }

        private void Render(HtmlRenderingContext hrc) {
        }

        /// <summary>
        /// Draws the drag preview with the same masks, but uses MovedRectangle instead of
        /// Rectangle.
        /// </summary>
        public override void RenderMove(DiagramRenderingContext ctx) {
            if(ctx.Type == DiagramRenderType.Graphics) {
                System.Drawing.Graphics gfx = (System.Drawing.Graphics)ctx.Context;
                RenderMove(gfx);
                if(ctx.ReferenceMode && ctx.MaskReferenceObjects) ApplyReferenceMask(gfx,MovedRectangle);
                if(ctx.TemplateMode && ctx.MaskFixedObjects) ApplyTemplateMask(gfx,MovedRectangle);
            }
        }

        private void Render(System.Drawing.Graphics gfx) {
            Render(gfx,(RectangleF)Rectangle); 
        }

        private void RenderMove(System.Drawing.Graphics gfx) {
            Render(gfx,(RectangleF)MovedRectangle);
        }

        /// <summary>
        /// A negative BorderWidth draws nothing. A positive one takes the pen width from
        /// GetWorldBorderSize, in world units, and zero draws a hairline. The pen is created for
        /// each draw and disposed right after.
        /// </summary>
        private void Render(System.Drawing.Graphics gfx, RectangleF rect) {
            if(BorderWidth < 0) return;
            Pen p;
            if(BorderWidth > 0) {
                DualSize s = GetWorldBorderSize(gfx);
                p = new Pen(BorderColor,s.Width);
            }
            else p = new Pen(BorderColor,0);

            DrawingFunctions.DrawRectangle(gfx, p, rect);
            p.Dispose();
        }

    }
}
