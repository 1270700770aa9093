using System;
using System.Collections;
using System.Drawing;
using Quaratia.Ubiquity.Collections;
using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity.DocumentModel
{
	/// <summary>
	/// Ordered list of diagram objects where index order is stacking order: the last item is the
	/// front-most and is drawn over the others.
	/// </summary>
	public class DiagramObjectCollection : CollectionWithEvents, ICloneable
	{
		public DiagramObjectCollection()
		{
		}
		public DiagramObjectCollection(DiagramObject[] o)
		{
			// A null array throws; each element goes through Add, so duplicates are kept.
			foreach (DiagramObject diagramObject in o)
				Add(diagramObject);
		}
		public DiagramObjectCollection(DiagramObject o)
		{
			Add(o);
		}
		
		#region Events
		// All events
		public event OrderChangedEventHandler OrderChanged;

		// Event Invokers
		private void OnOrderChanged(OrderChangedEventArgs e)
		{
			if( OrderChanged != null )
				OrderChanged(this, e);
		}
		#endregion

		#region List Methods

		public int Add(DiagramObject val)
		{
			return List.Add(val);
		}
		/// <summary>
		/// Duplicates are not checked; use MergeRange to skip objects already present.
		/// </summary>
		public void AddRange(DiagramObjectCollection objects)
		{
			foreach(DiagramObject obj in objects)
				Add(obj);
		}
		public void AddRange(DiagramObject[] objects)
		{
			foreach(DiagramObject obj in objects)
				Add(obj);
		}
		/// <summary>
		/// Objects already present are skipped, so merging the same collection twice adds nothing
		/// more.
		/// </summary>
		public void MergeRange(DiagramObjectCollection objects)
		{
			System.Diagnostics.Debug.Assert(objects != null, "Merge attempted with null collection");
			foreach(DiagramObject obj in objects)
				if(!Contains(obj))
					Add(obj);
		}

		/// <summary>
		/// Removing an object that is not in the collection does nothing.
		/// </summary>
		public void Remove(DiagramObject val)
		{
			if( List.Contains(val) )
				List.Remove(val);
		}
		public void RemoveRange(DiagramObjectCollection c)
		{
			foreach(DiagramObject obj in c)
				Remove(obj);
		}
		public void RemoveRange(DiagramObject[] c)
		{
			foreach(DiagramObject obj in c)
				Remove(obj);
		}


		public void Insert(int index, DiagramObject val)
		{
			List.Insert(index, val);
		}
		
		public bool Contains(DiagramObject val)
		{
			return List.Contains(val);
		}

		public DiagramObject this[int index] 
		{
			get 
			{
				// Yields null if the stored item is not a DiagramObject.
				return List[index] as DiagramObject;
			}
		}

		#endregion

		#region Copy Ops

		/// <summary>
		/// Make a shallow copy of this collection.
		/// </summary>
		/// <returns>Copy of collection.</returns>
		public object Clone()
		{
			// The copy holds the same object instances, so changing an object shows through both
			// collections.
			DiagramObjectCollection toReturn = new DiagramObjectCollection();
			toReturn.AddRange(this);
			return toReturn;
		}

		public DiagramObjectCollection DeepCopy(PersistableDocument newDoc)
		{
			Hashtable tmp = new Hashtable();
			// A fresh map is used here; callers that need the old-to-new mapping pass their own
			// table.
			return DeepCopy(newDoc, tmp);
		}

		/// <summary>
		/// Fills oldtonew with each original object and its copy so callers can repoint references
		/// to the copies. Passing one table to several calls builds a single map across
		/// collections.
		/// </summary>
		public DiagramObjectCollection DeepCopy(PersistableDocument newDoc, Hashtable oldtonew)
		{
			DiagramObjectCollection toReturn = new DiagramObjectCollection();
			foreach(DiagramObject obj in this)
			{
				DiagramObject copy = obj.Copy(newDoc);
				toReturn.Add(copy);
				oldtonew[obj] = copy;
			}
			
			return toReturn;
		}
		#endregion

		#region Area Selection

		public DiagramObjectCollection SelectContainedObjects(RectangleF rect)
		{
			DiagramObjectCollection toReturn = new DiagramObjectCollection();
			foreach( DiagramObject obj in this )
			{
				if(obj.IsInsideRectangle(rect))
					toReturn.Add(obj);
			}
			return toReturn;
		}

		#endregion

		#region Hit Tests

		public DiagramObject GetTopObjectAtPoint(PointF point)
		{
			// Scans from the end so the front-most object under the point wins over ones beneath
			// it.
			for( int i=List.Count-1; i>=0; i-- )
			{
				DiagramObject obj = this[i];
				if( obj.IsAtPoint(point) )
				{
					return obj;
				}
			}
			return null;
		}

		/// <summary>
		/// Use this method to get the resize box the mouse location is closest to.
		/// This method will also return the object that resize box belongs to, if any.
		/// The objects are checked in front to back order.
		/// </summary>
		/// <param name="loc">Mouse position.</param>
		/// <param name="gfx">Graphics context to use for coordinate transformations.</param>
		/// <param name="foundObject">The object whose resize box was found.</param>
		/// <param name="box">The resize box found near the mouse location.</param>
		public void GetResizeBoxAt(PointF loc, Graphics gfx, out DiagramObject foundObject, out ResizeBox box)
		{
			//calculate threshold length in 'document coordinates' - from device coordinates
			float threshold = Quaratia.Ubiquity.Drawing.DrawingFunctions.TransformSize(System.Drawing.Drawing2D.CoordinateSpace.World,
				System.Drawing.Drawing2D.CoordinateSpace.Device,
				new SizeF(_RESIZE_RECT_THRESHOLD, 0),
				gfx).Width;

			//check each resizebox for each object in this collection.
			//collect objects in a region around the mouse location to speed this up
			RectangleF scanRect = new RectangleF(loc.X - 2 * threshold, loc.Y - 2 * threshold, threshold * 4, threshold * 4);
			// Only objects that overlap or touch the scan square are tested. With a threshold of 1.5
			// world units, the square is 6 units wide, centred on the mouse.
			DiagramObjectCollection objs = SelectContainedObjects(scanRect);
			// Reverse order checks front-most objects first, so overlapping handles resolve to the
			// object on top.
			for( int i = objs.Count - 1; i >= 0; i-- )
			{
				DiagramObject obj = objs[i];
				ResizeBoxCollection boxes = obj.ResizeBoxes; //world coorinates
				foreach(ResizeBox rb in boxes )
				{
					float dist = Quaratia.Ubiquity.Drawing.DrawingFunctions.CalculateDistance(loc,
						new PointF(obj.Rectangle.X + rb.Offset.Width, obj.Rectangle.Y + rb.Offset.Height));
					// The first handle within the threshold is returned, not necessarily the
					// nearest one.
					if( dist <= threshold )
					{
						foundObject = obj;
						box = rb;
						return;
					}
				}
			}
			// Both outputs are null when no handle is within reach.
			foundObject = null;
			box = null;
		}

		#endregion

		#region Bounding Rectangle

		public RectangleF BoundingRectangle
		{
			get
			{
				// An empty collection never updates these, giving a rectangle at float.MaxValue
				// with a negative width and height.
				float left = float.MaxValue;
				float right = float.MinValue;
				float top = float.MaxValue;
				float bottom = float.MinValue;
				foreach( DiagramObject obj in this )
				{
					if( left > obj.Rectangle.Left )
						left = obj.Rectangle.Left;
					if( top > obj.Rectangle.Top )
						top = obj.Rectangle.Top;
					if( right < obj.Rectangle.Right )
						right = obj.Rectangle.Right;
					if( bottom < obj.Rectangle.Bottom )
						bottom = obj.Rectangle.Bottom;
				}
				return new RectangleF(left, top, right - left, bottom - top);
			}			
		}
		#endregion
		
		#region Z Ordering
		public int[] GetIndiciesOfObjects(DiagramObjectCollection c)
		{
			int [] toReturn = new int[c.Count];

			for( int i=0; i<toReturn.Length; i++ )
			{
				// An object not in this collection gives -1.
				toReturn[i] = List.IndexOf(c[i]);
			}
			return toReturn;
		}

		public void BringToFront(DiagramObjectCollection c)
		{
			//bring to the front, begining with the lowest index (closest to the back)
			//sort the child window indices ascending to make this work properly
			int [] indicies = GetIndiciesOfObjects(c);
			Array.Sort(indicies);
			// Example with indices 1 and 3 in five items: moving 1 to the end shifts the other to
			// 2, which is 3 - 1. Moved objects keep their relative order.
			for( int i=0; i<indicies.Length; i++ )
			{
				//offset is necessary because each removal shifts the remaining indicies down
				BringToFront(indicies[i] - i, false);
			}
			// Each move passes false, so listeners get one event for the whole batch.
			OnOrderChanged(new OrderChangedEventArgs(c));
		}
		public void SendToBack(DiagramObjectCollection c)
		{
			int [] indicies = GetIndiciesOfObjects(c);
			//send to the back, begining with the highest index (closest to the front)
			//sort the child window indices ascending to make this work properly
			Array.Sort(indicies);
			int rank = 0;
			// Example with indices 1 and 3: inserting the item from 3 at the front pushes the
			// other to 2, which is 1 + 1. Moved objects keep their relative order.
			for( int i=indicies.Length-1; i>=0; i-- )
			{
				//offset is necessary because each insert at index 0 shifts the remaining indicies up
				SendToBack(indicies[i] + rank, false);
				rank++;
			}
			OnOrderChanged(new OrderChangedEventArgs(c));

		}
		public void SendBackOneLevel(DiagramObjectCollection c)
		{
			int[] indicies = GetIndiciesOfObjects(c);
			Array.Sort(indicies);
			for( int i=0; i<indicies.Length; i++ )
				if( indicies[i] > i ) //not already packed at the back
					SendBackOneLevel(indicies[i], false);
			OnOrderChanged(new OrderChangedEventArgs(c));
		}
		public void BringForwardOneLevel(DiagramObjectCollection c)
		{
			int[] indicies = GetIndiciesOfObjects(c);
			Array.Sort(indicies);
			for( int i=indicies.Length-1; i>=0; i-- )
				if( indicies[i] < Count - indicies.Length + i ) //not already packed at the front
					BringForwardOneLevel(indicies[i], false);
			OnOrderChanged(new OrderChangedEventArgs(c));
		}
		public void BringToFront(DiagramObject obj)
		{
			int index = List.IndexOf(obj);
			BringToFront(index);
		}
		public void BringToFront(int index)
		{
			BringToFront(index, true);
		}
		/// <summary>
		/// A negative index, as IndexOf gives for a non-member, throws InvalidOperationException.
		/// </summary>
		private void BringToFront(int index, bool raiseEvents)
		{
			if( index < 0 )
				throw new InvalidOperationException("That object is not contained in this collection");
			DiagramObject obj = this[index];
			// The front-most object is left in place, but the event is still raised.
			if( index < Count-1 ) //not already in front
			{
				RemoveAt(index);
				Add(obj);
			}
			if( raiseEvents )
				OnOrderChanged(new OrderChangedEventArgs(new DiagramObjectCollection(obj)));
		}

		
		public void SendToBack(DiagramObject obj)
		{
			int index = List.IndexOf(obj);
			SendToBack(index);
		}
		public void SendToBack(int index)
		{
			SendToBack(index, true);
		}
		
		private void SendToBack(int index, bool raiseEvents)
		{
			if( index < 0 )
				throw new InvalidOperationException("That object is not contained in this collection");
			DiagramObject obj = this[index];
			// An object already at the back stays put; the event is still raised.
			if( index > 0 ) //not already sent to back
			{
				RemoveAt(index);
				Insert(0, obj);
			}
			if( raiseEvents )
				OnOrderChanged(new OrderChangedEventArgs(new DiagramObjectCollection(obj)));
		}

		/// <summary>
		/// Moves the specified object down one level in the z-order.
		/// </summary>
		/// <param name="obj">Object to move down.</param>
		/// <returns>The new index of the object if it moved, its previous index otherwise.</returns>
		public int SendBackOneLevel(DiagramObject obj)
		{
			int index = List.IndexOf(obj);
			SendBackOneLevel(index);
			// Worked from the index before the move: index 4 gives 3, index 0 stays 0. A
			// non-member throws before this line.
			return index == 0 ? 0 : index - 1;
		}
		public void SendBackOneLevel(int index)
		{
			SendBackOneLevel(index, true);
		}
		
		private void SendBackOneLevel(int index, bool raiseEvents)
		{
			if( index < 0 )
				throw new InvalidOperationException("That object is not contained in this collection");
			DiagramObject obj = this[index];
			// Moving down one level swaps the object with its neighbour beneath.
			if( index > 0 ) //not already sent to back
			{	
				DiagramObject obj2 = this[index-1];
				List[index] = obj2;
				List[index-1] = obj;
			}
			if( raiseEvents )
				OnOrderChanged(new OrderChangedEventArgs(new DiagramObjectCollection(obj)));
		}

		/// <summary>
		/// Move the specified object up one level int the z-order.
		/// </summary>
		/// <param name="obj">Object to move up.</param>
		/// <returns>The new index of the object if it moved, its previous index otherwise.</returns>
		public int BringForwardOneLevel(DiagramObject obj)
		{
			int index = List.IndexOf(obj);
			BringForwardOneLevel(index);
			// Worked from the index before the move: the front-most object keeps its index.
			return (index < Count - 1) ? index + 1 : index;
		}
		public void BringForwardOneLevel(int index)
		{
			BringForwardOneLevel(index, true);
		}
		
		private void BringForwardOneLevel(int index, bool raiseEvents)
		{
			if( index < 0 )
				throw new InvalidOperationException("That object is not contained in this collection");
			DiagramObject obj = this[index];
			if( index < Count - 1 ) //not already in front
			{	
				DiagramObject obj2 = this[index + 1];
				List[index] = obj2;
				List[index + 1] = obj;
			}
			if( raiseEvents )
				OnOrderChanged(new OrderChangedEventArgs(new DiagramObjectCollection(obj)));
		}
		#endregion

		/// <summary>
		/// Handle grab distance in device pixels, converted to world units per call so it stays
		/// constant on screen at any zoom.
		/// </summary>
		private static float _RESIZE_RECT_THRESHOLD = 3;

	}
}
