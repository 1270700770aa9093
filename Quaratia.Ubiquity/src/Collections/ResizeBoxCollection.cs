/*
 * Keeps a set of resize boxes and keeps each box's back-reference in step with membership: adding
 * or inserting points the box at this collection, and removing clears it. Boxes are found by fixed
 * position, by name for free boxes, or by index. DeepCopy builds a new collection whose boxes are
 * copies tied to the given document and to the new collection.
 */
using System;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.Collections;

namespace Quaratia.Ubiquity.Collections
{
	public class ResizeBoxCollection : CollectionWithEvents
	{
		public ResizeBoxCollection()
		{
		}

		internal int Add(ResizeBox val)
		{
			val.SetCollection(this);
			return List.Add(val);
		}

		internal void Remove(ResizeBox val)
		{
			val.SetCollection(null);
			List.Remove(val);
		}

		internal void Insert(int index, ResizeBox val)
		{

			val.SetCollection(this);
			List.Insert(index, val);
		}

		internal bool Contains(ResizeBox val)
		{
			return List.Contains(val);
		}

		internal ResizeBoxCollection DeepCopy(PersistableDocument newDoc)
		{
			ResizeBoxCollection boxesCopy;
			ResizeBox box, boxCopy;

			boxesCopy = new ResizeBoxCollection();
			foreach (object b in this)
			{
				box = b as ResizeBox;
				boxCopy = box.Copy(newDoc);
				boxCopy.SetCollection(boxesCopy);
				boxesCopy.Add(boxCopy);
			}

			return boxesCopy;
		}

		/// <summary>
		/// Returns the first box at the given position, or null if none matches. Free is refused
		/// here; free boxes are found by name through the string indexer.
		/// </summary>
		public ResizeBox this[ResizeBoxPosition pos]
		{
			get
			{
				ResizeBox box;

				if (pos == ResizeBoxPosition.Free)
					throw new InvalidOperationException("You can't get a free resize box with this operator");

				foreach (object b in this)
				{
					box = b as ResizeBox;
					if (box.Position == pos)
						return box;
				}

				return null;
			}
		}

		public ResizeBox this[string name]
		{
			get
			{
				ResizeBox box;

				foreach (object b in this)
				{
					box = b as ResizeBox;
					// Only free boxes can match by name, so a box at a fixed position is skipped
					// even when its name is equal.
					if (box.Position == ResizeBoxPosition.Free && box.Name.Equals(name))
						return box;
				}

				return null;
			}
		}

		public ResizeBox this[int index]
		{
			get
			{
				return List[index] as ResizeBox;
			}
		}
	}
}
