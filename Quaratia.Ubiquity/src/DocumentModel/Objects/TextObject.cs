/*
 * Specializes rectangular objects into editable text boxes, which may size themselves from their
 * content. With AutoSize on, the user can resize only from the Left and Right boxes. After such a
 * move, the height is recomputed from the new width through GetAutoSize. Any change to a
 * controlled property calls ResetSize as well. Subclasses that turn on AutoSize must provide
 * ResetSize and GetAutoSize.
 */
using System;
using System.Drawing;
using Quaratia.Ubiquity.DocumentModel.Saving;

using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
	public abstract class TextObject : RectangularDiagramObject,IEditableObject
	{
        public abstract object GetEditor(IDiagramEditor diagEd, out EditMode mode);
		/// <summary>
		/// With AutoSize on, blocks user dragging on six boxes and leaves only Left and Right, so
		/// width is the only dimension the user can set.
		/// </summary>
		public TextObject(PersistableDocument doc) : base(doc) {
            if (AutoSize) {
                ResizeBoxes[ResizeBoxPosition.TopLeft].AllowUserMove = false;
                ResizeBoxes[ResizeBoxPosition.TopRight].AllowUserMove = false;
                ResizeBoxes[ResizeBoxPosition.Top].AllowUserMove = false;
                ResizeBoxes[ResizeBoxPosition.BottomLeft].AllowUserMove = false;
                ResizeBoxes[ResizeBoxPosition.BottomRight].AllowUserMove = false;
                ResizeBoxes[ResizeBoxPosition.Bottom].AllowUserMove = false;
            }
		}

        public TextObject(PersistableDocument doc,Guid id) : base(doc,id) { }

        public event EventHandler TextRectangleChanged;
        protected virtual void OnTextRectangleChanged(EventArgs e) { if(TextRectangleChanged != null) TextRectangleChanged(this,e); }

        public virtual bool CanEdit { get { return true; } }
        public virtual bool AutoSize { get { return false; } }

        /// <summary>
        /// Skips ResetSize while the object has no resize boxes yet, since the size is read from
        /// those boxes.
        /// </summary>
        protected override void OnControlledPropertyChanged(EventArgs e) {
            if (AutoSize && ResizeBoxes.Count > 0) ResetSize();
            base.OnControlledPropertyChanged (e);
        }

        /// <summary>
        /// These defaults throw, so any subclass that returns true from AutoSize must override
        /// both.
        /// </summary>
        public virtual void ResetSize() { throw new InvalidOperationException("If you override AutoSize, you must implement this method"); }
        protected virtual DualSize GetAutoSize(float width) { throw new InvalidOperationException("If you override AutoSize, you must implement this method"); }

        public virtual DualRectangle GetTextEditorRectangle(Graphics gfx) { return Rectangle; }
        public virtual DualRectangle GetTextRectangle(Graphics gfx) { return Rectangle; }
        /// <summary>
        /// Positions a block of the given size vertically inside targetRect and keeps its X. For
        /// example, with Y=10, Height=100 and size height 40, Center gives 10+(50-20)=40 and Far
        /// gives 10+60=70. Any other enum value throws.
        /// </summary>
        protected DualPoint GetAlignedLocation(DualRectangle targetRect, DualSize size) {
            switch(VerticalAlignment) {
                case StringAlignment.Near:
                    return targetRect.Location;
                case StringAlignment.Center:
                    return new DualPoint(targetRect.X,targetRect.Y + (targetRect.Height/2 - size.Height/2));
                case StringAlignment.Far:
                    return new DualPoint(targetRect.X,targetRect.Y + (targetRect.Height - size.Height));
                default:
                    throw new InvalidOperationException("This is to make the compiler happy.");
            }
        }

        public override DiagramObject Copy(PersistableDocument newDoc) {
            TextObject result = (TextObject)base.Copy (newDoc);
            result.VerticalAlignment = VerticalAlignment;
            return result;
        }

        public override void Save(DocumentSavingContext.ObjectSavingContext ctx) {
            base.Save (ctx);
        }

        public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx) {
            base.Load (ctx);
        }

        /// <summary>
        /// In auto mode, only the Left, Right and BottomRight boxes change the rectangle.
        /// BottomRight is kept because SetSize moves that box, even though user moves on it are
        /// turned off. Moves from any other box leave the rectangle unchanged, and the boxes snap
        /// back.
        /// </summary>
        protected override void ProcessResizeBoxMove(ResizeBox box) {
            if (!AutoSize) base.ProcessResizeBoxMove(box);
            else {
                DualRectangle rect = new DualRectangle(new PointF(0,0),Size);
                // only allow left/right movement!
                switch(box.Position) {
                    case ResizeBoxPosition.Left:
                        rect.X += box.MovementOffset.Width;
                        rect.Width -= box.MovementOffset.Width;
                        break;
                    case ResizeBoxPosition.Right:
                        rect.Width += box.MovementOffset.Width;
                        break;
                    case ResizeBoxPosition.BottomRight:
                        rect.Size += box.MovementOffset;
                        break;
                }

                // After a horizontal move, the height comes from GetAutoSize at the new width. The
                // dragged box is re-centred vertically on that height. For example, a new height
                // of 60 and a box Offset height of 25 give a MovementOffset height of 30-25=5.
                if (box.Position == ResizeBoxPosition.Left || box.Position == ResizeBoxPosition.Right) {
                    DualSize s = GetAutoSize(rect.Width);
                    rect.Height = s.Height;
                    box.MovementOffset = new DualSize(box.MovementOffset.Width, s.Height / 2.0f - box.Offset.Height);
                }

                foreach (ResizeBox b in ResizeBoxes) {
                    if(b != box) 
                        SetMovementOffset(b,(RectangleF)rect);
                }
                
            }
        }
	}
}
