/*
 * A link belongs to a linking object and keeps an ordered list of Target objects in which index 0
 * is treated specially. FirstTargetChanged is raised when a target is added to an empty list, when
 * the first target is removed, when a move involves position 0, and when the text of the target at
 * index 0 changes. Every target's TextChanged is wired to this link when the target is added,
 * copied or loaded, so the link can watch whichever target is at the front.
 */
using System;
using System.Collections;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class Link : PersistableObject
	{
		public event EventHandler FirstTargetChanged;

		protected void OnFirstTargetChanged(EventArgs e)
		{
			if( FirstTargetChanged != null )
				FirstTargetChanged(this, e);
		}

		#region Construction, Copying

		public Link(PersistableDocument doc, PersistableObject linkingObject) : base(doc)
		{
			_LinkingObject = linkingObject;
			_TargetArray = new ArrayList();
		}
		public Link(PersistableDocument doc, Guid id) : base(doc, id)
		{
			// Used when loading. Load sets the linking object later, but the list must exist
			// before Load adds targets to it.
			_TargetArray = new ArrayList();
		}

		public Link Copy(PersistableDocument newDoc, PersistableObject linkingObject)
		{
			Link toReturn = this.CopyToDocument(newDoc) as Link;
			toReturn._LinkingObject = linkingObject;
			// Drops any handlers held by the copy, so the copy starts with no FirstTargetChanged
			// listeners.
			toReturn.FirstTargetChanged = null;
			// A new list keeps the copy's targets apart from this link's. Each target is copied
			// into newDoc and wired to the copy's handler rather than this one's.
			toReturn._TargetArray = new ArrayList();
			foreach( Target target in _TargetArray )
			{
				Target t = target.Copy(newDoc);
				toReturn._TargetArray.Add(t);
				t.TextChanged += new EventHandler(toReturn.Target_TextChanged);
			}
			return toReturn;
		}

		#endregion

		#region Saving

		public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			ctx.SaveEntry("linking-object", new ObjectReference(_LinkingObject, ctx.DocumentContext));
			OrderedList targets = new OrderedList(ctx.DocumentContext);
			ctx.SaveEntry("targets", targets);
			foreach( Target t in _TargetArray )
				targets.SaveEntry(new ObjectReference(t, ctx.DocumentContext));
		}

		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			_LinkingObject = ((ObjectReference)ctx.GetEntry("linking-object")).ReferredObject;
			OrderedList targets = (OrderedList)ctx.GetEntry("targets");
			Saveable[] tgts = targets.Entries;
			foreach( Saveable sl in tgts )
			{
				ObjectReference t = (ObjectReference)sl;
				Target target = (Target)t.ReferredObject;
				_TargetArray.Add(target);
				target.TextChanged += new EventHandler(Target_TextChanged);
			}
		}

		public override string TypeName
		{
			get { return "Quaratia:Link"; }
		}

		#endregion

		#region Target Access

		public PersistableObject LinkingObject
		{
			get { return _LinkingObject; }
		}

		public Target[] Targets
		{
			get { return (Target[])_TargetArray.ToArray(typeof(Target)); }
		}

		/// <summary>
		/// Add a target to this link.
		/// </summary>
		/// <returns>New target.</returns>
		public Target AddTarget()
		{
			Target target = new Target(ContainingDocument);
			_TargetArray.Add(target);
			target.TextChanged += new EventHandler(Target_TextChanged);
			// Only a target added to an empty list becomes first. Later additions are appended
			// behind it and raise nothing.
			if(_TargetArray.Count == 1)
				OnFirstTargetChanged(EventArgs.Empty);
			return target;
		}

		/// <summary>
		/// Remove a target from this link.
		/// </summary>
		/// <param name="target">Target to remove.</param>
		public void RemoveTarget(Target target)
		{
			bool wasFirstTarget = false;
			// Index 0 is read before removal, so the list must hold at least one target. If the
			// target is not in the list, Remove leaves it unchanged.
			if(_TargetArray[0].Equals(target))
				wasFirstTarget = true;
			_TargetArray.Remove(target);
			if(wasFirstTarget)
				OnFirstTargetChanged(EventArgs.Empty);
		}

		public void MoveTarget(int index, int delta)
		{
			Target t = (Target)_TargetArray[index];
			_TargetArray.RemoveAt(index);
			_TargetArray.Insert(index + delta, t);
			// For example, index 2 with delta -2 moves that target to the front, and index 0 with
			// delta 1 moves the first target back. Both raise the event. index + delta must be a
			// valid insert position after the removal.
			if(index == 0 || index + delta == 0)
				OnFirstTargetChanged(EventArgs.Empty);
		}

		#endregion

		#region Private Members

		private PersistableObject _LinkingObject;
		private ArrayList _TargetArray;

		private void Target_TextChanged(object sender, EventArgs e)
		{
			Target t = (Target)sender;
			// Text changes of targets other than the one at index 0 are ignored.
			if(_TargetArray[0].Equals(t))
				OnFirstTargetChanged(EventArgs.Empty);
		}

		#endregion
	}
}
