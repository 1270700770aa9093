/*
 * Models one handle of a resize frame, with a committed offset and a pending movement offset.
 * MoveBox first runs the drag through ConstrainMotion, so the handle cannot cross its opposite
 * handle. It then keeps only the components the movement freedom allows, or for corner freedoms
 * projects the drag onto the frame diagonal. The result becomes the pending offset and Move is
 * raised. CommitMovement later adds the pending offset to Offset. Handles other than Free look up
 * their partners through the collection set by SetCollection, so it must be set before they are
 * moved.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.Collections;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class ResizeBox : PersistableObject
	{
		public event EventHandler Move;
		private DualSize _Offset = SizeF.Empty;
		/// <summary>
		/// Pending offset of a drag in progress; CommitMovement adds it to _Offset and resets it to
		/// empty.
		/// </summary>
		private DualSize _MovementOffset;
		private bool _AllowUserMove = true;
		private ResizeBoxCollection _Collection;
		private string _Name;

		private ResizeBoxPosition _Position;
		private ResizeBoxMovementFreedom _AllowedMovementFreedom;

		public ResizeBox(PersistableDocument doc, ResizeBoxPosition pos, ResizeBoxMovementFreedom allowed) : base(doc)
		{
			_Position = pos;
			CheckMovementFreedom(allowed);
			_AllowedMovementFreedom = allowed;
		}
		/// <summary>
		/// Named boxes are always Free, and a null or empty name throws.
		/// </summary>
		public ResizeBox(PersistableDocument doc, ResizeBoxMovementFreedom allowed, string name) : this(doc, ResizeBoxPosition.Free, allowed)
		{
			if(name == null || name.Length == 0) throw new InvalidOperationException("Only Free positions can have a name, and it must not be an empty string");
			_Name = name;
		}
		/// <summary>
		/// Loading constructor; the fields are filled by Load.
		/// </summary>
		public ResizeBox(PersistableDocument doc, Guid id) : base(doc, id)
		{}

		public virtual ResizeBox Copy (PersistableDocument newDoc)
		{
			ResizeBox rb = (ResizeBox)CopyToDocument(newDoc);
			// The copy starts with no Move subscribers.
			rb.Move = null;
			return rb;
		}
		internal void SetCollection(ResizeBoxCollection c)
		{
			_Collection = c;
		}

		#region Specification Of Movement

		/// <summary>
		/// Freedom used by MoveBox(SizeF): edge handles move on one axis, corner handles
		/// diagonally, Free handles on both axes.
		/// </summary>
		private ResizeBoxMovementFreedom DefaultMovementFreedom
		{
			get
			{
				switch(_Position)
				{
					case ResizeBoxPosition.Bottom : return ResizeBoxMovementFreedom.UpDown;
					case ResizeBoxPosition.BottomLeft : return ResizeBoxMovementFreedom.DownLeft;
					case ResizeBoxPosition.BottomRight : return ResizeBoxMovementFreedom.DownRight;
					case ResizeBoxPosition.Left : return ResizeBoxMovementFreedom.LeftRight;
					case ResizeBoxPosition.Right : return ResizeBoxMovementFreedom.LeftRight;
					case ResizeBoxPosition.Top : return ResizeBoxMovementFreedom.UpDown;
					case ResizeBoxPosition.TopLeft : return ResizeBoxMovementFreedom.UpLeft;
					case ResizeBoxPosition.TopRight : return ResizeBoxMovementFreedom.UpRight;
					case ResizeBoxPosition.Free: return ResizeBoxMovementFreedom.UpDown | ResizeBoxMovementFreedom.LeftRight;
					default : throw new InvalidOperationException("Unrecognized position");
				}
			}
		}
		
		private void CheckMovementFreedom(ResizeBoxMovementFreedom mov)
		{
		}

		/// <summary>
		/// Only Free boxes carry a name, so reading it for any other position throws.
		/// </summary>
		public string Name { get { if(_Position != ResizeBoxPosition.Free) throw new InvalidOperationException("Only get the name of Free boxes"); return _Name; } }

		public DualSize Offset { get { return _Offset; } set { _Offset = value; } }
		public DualSize MovementOffset { get { return _MovementOffset; } set { _MovementOffset = value; } }
		public ResizeBoxPosition Position { get { return _Position; } }
		public bool AllowUserMove { get { return _AllowUserMove; } set { _AllowUserMove = value; } }
		
		public ResizeBoxMovementFreedom AllowedMovementFreedom { get { return _AllowedMovementFreedom; } set { _AllowedMovementFreedom = value; } }
		internal void CommitMovement()
		{
			_Offset += _MovementOffset;
			_MovementOffset = SizeF.Empty;
		}
		/// <summary>
		/// Projects a drag onto the line through two opposite corner handles. If the two share a
		/// column or a row, the result is zero. Otherwise the drag keeps its width and gets y =
		/// slope × width. If y falls on the wrong side of the drag height (below it when flip is
		/// false, above it when true), the height is kept instead and x = height / slope. Example:
		/// corners at (0,0) and (100,50) give slope 0.5; a drag of (20,30) with flip false gives y
		/// = 10 &lt; 30, so the result is (60,30).
		/// </summary>
		private DualSize GetDiagonalOffset(DualSize offset, ResizeBox box1, ResizeBox box2, bool flip)
		{
			SizeF offset1 = box1.Offset;
			SizeF offset2 = box2.Offset;
			
			if(offset2.Width == offset1.Width || offset2.Height == offset1.Height) return new SizeF(0,0);
			
			float slope = (offset2.Height - offset1.Height) / (offset2.Width - offset1.Width);
			float y = slope * offset.Width;
			bool conditionFailed = ((!flip && y < offset.Height) || (flip && y > offset.Height));
			
			if(conditionFailed)
			{
				float x = offset.Height / slope;
				return new SizeF(x, offset.Height);
			}
			else
				return new SizeF(offset.Width, y);
		}

		/// <summary>
		/// Free boxes get the drag back unchanged; every other position fetches its opposite handle
		/// from the collection and limits the move against it.
		/// </summary>
		private DualSize ConstrainMotion(DualSize offset)
		{
			ResizeBox oppositeBox = null;
			switch (this.Position)
			{
				case ResizeBoxPosition.Bottom :
					oppositeBox = this._Collection[ResizeBoxPosition.Top];
					break;
				case ResizeBoxPosition.BottomLeft :
					oppositeBox = this._Collection[ResizeBoxPosition.TopRight];
					break;
				case ResizeBoxPosition.BottomRight : 
					oppositeBox = this._Collection[ResizeBoxPosition.TopLeft];
					break;
				case ResizeBoxPosition.Left :
					oppositeBox = this._Collection[ResizeBoxPosition.Right];
					break;
				case ResizeBoxPosition.Right :
					oppositeBox = this._Collection[ResizeBoxPosition.Left];
					break;
				case ResizeBoxPosition.Top :
					oppositeBox = this._Collection[ResizeBoxPosition.Bottom];
					break;
				case ResizeBoxPosition.TopLeft :
					oppositeBox = this._Collection[ResizeBoxPosition.BottomRight];
					break;
				case ResizeBoxPosition.TopRight :
					oppositeBox = this._Collection[ResizeBoxPosition.BottomLeft];
					break;
				case ResizeBoxPosition.Free :
					return offset;
			}

			DualSize inversionPoint = this.Offset + offset;
			DualSize offsetFromInversion = inversionPoint - oppositeBox.Offset;
			DualSize currentOffsetFromInversion = this.Offset - oppositeBox.Offset;
			
			// A sign change between the current gap and the gap after the move means the handle
			// would cross the opposite one on this axis. Example: Right at width 100, Left at 0, a
			// drag of -150 gives a new gap of -50 against 100, so the width becomes -100 +
			// MIN_HEIGHT_WIDTH.
			if(offsetFromInversion.Width * currentOffsetFromInversion.Width < 0)
			{
				float widthSign = System.Math.Sign(currentOffsetFromInversion.Width);
				// Stops the handle MIN_HEIGHT_WIDTH (1/24 inch) from the opposite handle, on the
				// side it started from, so the two never meet.
				offset.Width = -currentOffsetFromInversion.Width + widthSign * DiagramObject.MIN_HEIGHT_WIDTH; 
			}

			// The same clamp applied on the vertical axis.
			if(offsetFromInversion.Height * currentOffsetFromInversion.Height < 0)
			{
				float heightSign = System.Math.Sign(currentOffsetFromInversion.Height);
				offset.Height = -currentOffsetFromInversion.Height + heightSign * DiagramObject.MIN_HEIGHT_WIDTH;
			}

			return offset;
		}
		
		/// <summary>
		/// Flags are tested in order, and a later diagonal flag overwrites whatever earlier flags
		/// set, so only the last matching diagonal counts; an axis whose bit is absent stays at
		/// zero.
		/// </summary>
		public void MoveBox(SizeF offset, ResizeBoxMovementFreedom freedom)
		{
			
			offset = ConstrainMotion(offset);
			SizeF ret = SizeF.Empty;
			if((freedom & ResizeBoxMovementFreedom.LeftRight) > 0)
				ret.Width = offset.Width;
			if((freedom & ResizeBoxMovementFreedom.UpDown) > 0)
				ret.Height = offset.Height;
			if((freedom & ResizeBoxMovementFreedom.UpLeft) > 0)
				ret = GetDiagonalOffset(offset, _Collection[ResizeBoxPosition.TopLeft], _Collection[ResizeBoxPosition.BottomRight], true);
			if((freedom & ResizeBoxMovementFreedom.UpRight) > 0)
				ret = GetDiagonalOffset(offset, _Collection[ResizeBoxPosition.TopRight], _Collection[ResizeBoxPosition.BottomLeft], true);
			if((freedom & ResizeBoxMovementFreedom.DownLeft) > 0)
				ret = GetDiagonalOffset(offset, _Collection[ResizeBoxPosition.TopRight], _Collection[ResizeBoxPosition.BottomLeft], false);
			if((freedom & ResizeBoxMovementFreedom.DownRight) > 0)
				ret = GetDiagonalOffset(offset, _Collection[ResizeBoxPosition.TopLeft], _Collection[ResizeBoxPosition.BottomRight], false);

			// The result is only pending; Offset changes only when CommitMovement runs.
			_MovementOffset = ret;
			OnMove(new EventArgs());
		}
		public void MoveBox(SizeF offset)
		{
			MoveBox(offset, DefaultMovementFreedom);
		}

		public void OnMove(EventArgs e)
		{
			if(Move != null) Move(this, e);
		}

		#endregion

		#region Saving and Loading

		public  override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			ctx.SaveEntry("offset-width", new Scalar(_Offset.Width, ctx.DocumentContext));
			ctx.SaveEntry("offset-height", new Scalar(_Offset.Height, ctx.DocumentContext));
			ctx.SaveEntry("name", _Name);
			ctx.SaveEntry("position", _Position.ToString());
			ctx.SaveEntry("allowed-movement-freedom", _AllowedMovementFreedom.ToString());
			ctx.SaveEntry("allow-user-move", _AllowUserMove.ToString());
		}
		/// <summary>
		/// Reads back every entry Save writes; position and freedom are parsed with Enum.Parse from
		/// the names ToString wrote, and the move flag with bool.Parse.
		/// </summary>
		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			_Offset.Width = (float)((Scalar)ctx.GetEntry("offset-width")).Value;
			_Offset.Height = (float)((Scalar)ctx.GetEntry("offset-height")).Value;
			_Name = ((Scalar)ctx.GetEntry("name")).Value.ToString();
			_Position = (ResizeBoxPosition)Enum.Parse(typeof(ResizeBoxPosition), ((Scalar)ctx.GetEntry("position")).Value.ToString());
			_AllowedMovementFreedom = (ResizeBoxMovementFreedom)Enum.Parse(typeof(ResizeBoxMovementFreedom), ((Scalar)ctx.GetEntry("allowed-movement-freedom")).Value.ToString());
			_AllowUserMove = bool.Parse(((Scalar)ctx.GetEntry("allow-user-move")).Value.ToString());
		}
		public override string TypeName
		{
			get
			{
				return "Quaratia:ResizeBox";
			}
		}
		#endregion
	}
}
