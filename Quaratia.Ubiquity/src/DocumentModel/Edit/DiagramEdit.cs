/*
 * Records one editing action on a diagram and applies or reverses it. Commit dispatches on Action
 * to a CommitX method, and RollBack dispatches to the matching RollBackX; both then call the base
 * method to raise the event. Each commit stores what its undo needs in _RollbackInfo, which the
 * matching rollback reads, so a rollback needs an earlier commit. After a rollback, _WasRolledBack
 * stays set, and a later commit of AddLink, AddAnnotation, Add or Resize reuses the stored state
 * instead of starting fresh.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity.DocumentModel.Edit
{	
	public class DiagramEdit : DocumentEdit 
	{
		private DiagramObjectCollection _Objects;
		private ArrayList _Groups;
		private SizeF _MovementOffset;
		private Diagram _Diagram;
		private Template _ActiveTemplate;
		private DiagramEditAction _Action;
		/// <summary>
		/// Written by each commit and read by the matching rollback. Its keys depend on Action:
		/// "Template", "Link", "Annotation", "DiagramObjects", the two group maps, "Annotations",
		/// or one entry per object for Move and Resize.
		/// </summary>
		private Object _RollbackInfo = null;
		/// <summary>
		/// Set by the first rollback and never cleared, so every commit after it takes the redo
		/// path.
		/// </summary>
		private Boolean _WasRolledBack = false;


		public DiagramEdit(DiagramEditAction action, Diagram d, DiagramObjectCollection objects)
		{
			_Action = action;
			_Diagram = d;
			// The collection is cloned here, so the edit keeps the set of objects it was created
			// with.
			_Objects = (DiagramObjectCollection) objects.Clone();
			_Groups = new ArrayList();
		}

		/// <summary>
		/// Groups to form again when a rolled-back Add is committed again; the list starts empty.
		/// </summary>
		public ArrayList Groups
		{
			set
			{
				_Groups = value;
			}
		}

		public DiagramObjectCollection Objects
		{
			get
			{
				return _Objects;
			}
		}

		public Diagram Diagram
		{
			get
			{
				return _Diagram;
			}
		}

		public DiagramEditAction Action
		{
			get
			{
				return _Action;
			}
		}

		/// <summary>
		/// Offset given to each object's Move by CommitMove and CommitAdd; RollBackAdd sets it back
		/// to zero.
		/// </summary>
		public SizeF MovementOffset
		{
			get
			{
				return _MovementOffset;
			}
			set
			{
				_MovementOffset = value;
			}
		}

		public Template ActiveTemplate
		{
			get
			{
				return _ActiveTemplate;
			}
			set
			{
				_ActiveTemplate = value;
			}
		}

		public object RollbackInfo
		{
			get
			{
				return _RollbackInfo;
			}
		}

		public bool WasRolledBack
		{
			get
			{
				return _WasRolledBack;
			}
		}

		public override void Commit()
		{
			// An action not listed here changes nothing but still raises Committed.
			switch (Action)
			{
				case DiagramEditAction.Resize:
					CommitResize();
					break;
				case DiagramEditAction.Move:
					CommitMove();
					break;
				case DiagramEditAction.Add:
					CommitAdd();
					break;
				case DiagramEditAction.Delete:
					CommitDelete();
					break;
				case DiagramEditAction.Group:
					CommitGroup();
					break;
				case DiagramEditAction.Ungroup:
					CommitUngroup();
					break;
				case DiagramEditAction.BringToFront:
					CommitBringToFront();
					break;
				case DiagramEditAction.SendToBack:
					CommitSendToBack();
					break;
				case DiagramEditAction.BringForward:
					CommitBringForward();
					break;
				case DiagramEditAction.SendBackward:
					CommitSendBackward();
					break;
				case DiagramEditAction.AddLink:
					CommitAddLink();
					break;
				case DiagramEditAction.RemoveLink:
					CommitRemoveLink();
					break;
				case DiagramEditAction.AddAnnotation:
					CommitAddAnnotation();
					break;
				case DiagramEditAction.RemoveAnnotation:
					CommitRemoveAnnotation();
					break;
				case DiagramEditAction.SetTemplate:
					CommitSetTemplate();
					break;
			}

			base.Commit();
		}

		public override void RollBack()
		{
			// Set before the dispatch; rollback methods do not read it, only later commits do.
			_WasRolledBack = true;
			switch (Action)
			{
				case DiagramEditAction.Move:
					RollBackMove();
					break;
				case DiagramEditAction.Add:
					RollBackAdd();
					break;
				case DiagramEditAction.Delete:
					RollBackDelete();
					break;
				case DiagramEditAction.Resize:
					RollBackResize();
					break;
				case DiagramEditAction.Group:
					RollBackGroup();
					break;
				case DiagramEditAction.Ungroup:
					RollBackUngroup();
					break;
				case DiagramEditAction.BringToFront:
					RollBackBringToFront();
					break;
				case DiagramEditAction.SendToBack:
					RollBackSendToBack();
					break;
				case DiagramEditAction.BringForward:
					RollBackBringForward();
					break;
				case DiagramEditAction.SendBackward:
					RollBackSendBackward();
					break;
				case DiagramEditAction.AddLink:
					RollBackAddLink();
					break;
				case DiagramEditAction.RemoveLink:
					RollBackRemoveLink();
					break;
				case DiagramEditAction.AddAnnotation:
					RollBackAddAnnotation();
					break;
				case DiagramEditAction.RemoveAnnotation:
					RollBackRemoveAnnotation();
					break;
				case DiagramEditAction.SetTemplate:
					RollBackSetTemplate();
					break;
			}

			base.RollBack();
		}

		/// <summary>
		/// Saves the current template, and leaves the key out when there is none. The new template
		/// is applied only if the library still holds it; otherwise a message is shown, the diagram
		/// is unchanged, and Committed is still raised.
		/// </summary>
		private void CommitSetTemplate()
		{
			Hashtable rollbackInfo = new Hashtable();
			if (this._Diagram.ActiveTemplate != null)
				rollbackInfo["Template"] = _Diagram.ActiveTemplate;

			_RollbackInfo = rollbackInfo;

			if (((DesignDocument) Diagram.ContainingDocument).TemplateLibrary.HasTemplate(ActiveTemplate))
				_Diagram.ActiveTemplate = ActiveTemplate;
			else
				MessageBox.Show("The template no longer exists.\r\nThis action cannot be completed.");
		}

		private void RollBackSetTemplate()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			// A missing key reads as null, so rolling back to "no previous template" sets
			// ActiveTemplate to null.
			if (rollbackInfo["Template"] != null)
			{
				Template t = (Template) rollbackInfo["Template"];
				if (((DesignDocument) Diagram.ContainingDocument).TemplateLibrary.HasTemplate(t))
					_Diagram.ActiveTemplate = t;
				else
					MessageBox.Show("The template no longer exists.\r\nThis action cannot be completed.");
			}
			else
				_Diagram.ActiveTemplate = null;
		}

		/// <summary>
		/// The first commit has Objects[0] create a new link. A redo adds back the link saved by
		/// the previous commit, so the same link returns. In both cases the editing link is
		/// recorded afterwards for the next redo.
		/// </summary>
		private void CommitAddLink()
		{
			if (_WasRolledBack)
			{
				Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
				Link link = (Link) rollbackInfo["Link"];
				Objects[0].AddLink(link);
			}
			else
				Objects[0].AddLink();

			Hashtable rollbackInfo2 = new Hashtable();
			rollbackInfo2["Link"] = this.Objects[0].GetEditingLink();
			_RollbackInfo = rollbackInfo2;
		}

		/// <summary>
		/// Link and annotation actions use only Objects[0].
		/// </summary>
		private void RollBackAddLink()
		{
			Objects[0].RemoveLink();
		}

		/// <summary>
		/// The link is captured before removal so that rollback adds back that same link.
		/// </summary>
		private void CommitRemoveLink()
		{
			Hashtable rollbackInfo = new Hashtable();
			rollbackInfo["Link"] = this.Objects[0].GetEditingLink();
			_RollbackInfo = rollbackInfo;

			Objects[0].RemoveLink();
		}

		private void RollBackRemoveLink()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			Link link = (Link) rollbackInfo["Link"];
			Objects[0].AddLink(link);
		}

		/// <summary>
		/// Works like CommitAddLink: the first commit annotates the object, and a redo adds back
		/// the saved annotation. The result is then recorded for the next redo.
		/// </summary>
		private void CommitAddAnnotation()
		{
			if (_WasRolledBack)
			{
				Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
				Annotation a = (Annotation) rollbackInfo["Annotation"];
				Objects[0].ContainingDocument.AddAnnotation(Objects[0], a);
			}
			else
				Objects[0].ContainingDocument.Annotate(Objects[0]);

			Hashtable rollbackInfo2 = new Hashtable();
			rollbackInfo2["Annotation"] = Objects[0].Annotation;
			_RollbackInfo = rollbackInfo2;
		}

		private void RollBackAddAnnotation()
		{
			Objects[0].ContainingDocument.RemoveAnnotation(Objects[0]);
		}

		/// <summary>
		/// The annotation is captured before removal so that rollback adds back the same instance.
		/// </summary>
		private void CommitRemoveAnnotation()
		{
			Hashtable rollbackInfo = new Hashtable();
			rollbackInfo["Annotation"] = Objects[0].Annotation;
			_RollbackInfo = rollbackInfo;

			Objects[0].ContainingDocument.RemoveAnnotation(Objects[0]);
		}

		private void RollBackRemoveAnnotation()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			Annotation a = (Annotation) rollbackInfo["Annotation"];
			Objects[0].ContainingDocument.AddAnnotation(Objects[0], a);
		}

		/// <summary>
		/// The four z-order actions share one pattern. A clone of the full object order is taken
		/// before reordering, and rollback swaps that clone back in whole.
		/// </summary>
		private void CommitBringToFront()
		{
			Hashtable rollbackInfo = new Hashtable();
			rollbackInfo["DiagramObjects"] = (DiagramObjectCollection) Diagram.DiagramObjects.Clone();
			_RollbackInfo = rollbackInfo;

			Diagram.DiagramObjects.BringToFront(Objects);
		}

		private void RollBackBringToFront()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			// The restored collection is a different instance from the live one, so its events are
			// attached again and the visible objects are reset.
			Diagram.DiagramObjects = (DiagramObjectCollection) rollbackInfo["DiagramObjects"];
			Diagram.AttachDiagramObjectEvents();
			Diagram.ResetVisibleObjects();
		}

		private void CommitSendToBack()
		{
			Hashtable rollbackInfo = new Hashtable();
			rollbackInfo["DiagramObjects"] = (DiagramObjectCollection) Diagram.DiagramObjects.Clone();
			_RollbackInfo = rollbackInfo;

			Diagram.DiagramObjects.SendToBack(Objects);
		}

		private void RollBackSendToBack()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			Diagram.DiagramObjects = (DiagramObjectCollection) rollbackInfo["DiagramObjects"];
			Diagram.AttachDiagramObjectEvents();
			Diagram.ResetVisibleObjects();
		}

		private void CommitBringForward()
		{
			Hashtable rollbackInfo = new Hashtable();
			rollbackInfo["DiagramObjects"] = (DiagramObjectCollection) Diagram.DiagramObjects.Clone();
			_RollbackInfo = rollbackInfo;

			Diagram.DiagramObjects.BringForwardOneLevel(Objects);
		}

		private void RollBackBringForward()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			Diagram.DiagramObjects = (DiagramObjectCollection) rollbackInfo["DiagramObjects"];
			Diagram.AttachDiagramObjectEvents();
			Diagram.ResetVisibleObjects();
		}

		private void CommitSendBackward()
		{
			Hashtable rollbackInfo = new Hashtable();
			rollbackInfo["DiagramObjects"] = (DiagramObjectCollection) Diagram.DiagramObjects.Clone();
			_RollbackInfo = rollbackInfo;

			Diagram.DiagramObjects.SendBackOneLevel(Objects);
		}

		private void RollBackSendBackward()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			Diagram.DiagramObjects = (DiagramObjectCollection) rollbackInfo["DiagramObjects"];
			Diagram.AttachDiagramObjectEvents();
			Diagram.ResetVisibleObjects();
		}

		/// <summary>
		/// Both the table and each value list are cloned, so the snapshot shares no lists with the
		/// live map.
		/// </summary>
		private Hashtable CopyObjectsToGroupId()
		{
			Hashtable copy = new Hashtable();
			foreach(object groupedObject in Diagram.ObjectsToGroupId.Keys)
			{
				ArrayList list = Diagram.ObjectsToGroupId[groupedObject] as ArrayList;
				copy.Add(groupedObject, list.Clone());
			}
			return copy;
		}

		/// <summary>
		/// Same as CopyObjectsToGroupId for the map from group id to objects; each object
		/// collection is cloned.
		/// </summary>
		private Hashtable CopyGroupIdToObjects()
		{
			Hashtable copy = new Hashtable();
			foreach(object groupId in Diagram.GroupIdToObjects.Keys)
			{
				DiagramObjectCollection collection = Diagram.GroupIdToObjects[groupId] as DiagramObjectCollection;
				copy.Add(groupId, collection.Clone());
			}
			return copy;
		}

		/// <summary>
		/// Group and Ungroup snapshot both maps before changing them. Rollback assigns the
		/// snapshots back whole rather than reversing step by step.
		/// </summary>
		private void CommitGroup()
		{
			Hashtable rollbackInfo = new Hashtable();
			rollbackInfo["ObjectsToGroupId"] = this.CopyObjectsToGroupId();
			rollbackInfo["GroupIdToObjects"] = this.CopyGroupIdToObjects();
			_RollbackInfo = rollbackInfo;

			Diagram.Group(Objects);
		}
		private void RollBackGroup()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			Diagram.ObjectsToGroupId = (Hashtable) rollbackInfo["ObjectsToGroupId"];
			Diagram.GroupIdToObjects = (Hashtable) rollbackInfo["GroupIdToObjects"];
		}

		private void CommitUngroup()
		{
			Hashtable rollbackInfo = new Hashtable();
			rollbackInfo["ObjectsToGroupId"] = this.CopyObjectsToGroupId();
			rollbackInfo["GroupIdToObjects"] = this.CopyGroupIdToObjects();
			_RollbackInfo = rollbackInfo;

			Diagram.UnGroup(Objects);
		}

		private void RollBackUngroup()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			Diagram.ObjectsToGroupId = (Hashtable) rollbackInfo["ObjectsToGroupId"];
			Diagram.GroupIdToObjects = (Hashtable) rollbackInfo["GroupIdToObjects"];
		}

		/// <summary>
		/// If any reference object's reference is gone from the library, the whole add is refused.
		/// Nothing is moved or added and _RollbackInfo is kept, though base.Commit still raises
		/// Committed.
		/// </summary>
		private void CommitAdd()
		{
			foreach (DiagramObject o in Objects)
			{
				if (o is Quaratia.Ubiquity.DocumentModel.Objects.ReferenceDiagramObject)
				{
					Quaratia.Ubiquity.DocumentModel.Objects.ReferenceDiagramObject reference = (Quaratia.Ubiquity.DocumentModel.Objects.ReferenceDiagramObject) o;
					Reference refObject = reference.ContainedReference;
					if (!((DesignDocument) Diagram.ContainingDocument).ReferenceLibrary.HasReference(refObject))
					{
						MessageBox.Show("The reference no longer exists.\r\nThis action cannot be completed.");
						return;
					}
				}
			}

			Hashtable annotations, rollbackInfo;
			foreach (DiagramObject o in Objects)
				o.Move(MovementOffset);

			Diagram.DiagramObjects.AddRange(Objects);

			// On a redo, annotations saved by the previous commit are attached again and the
			// groups in _Groups are formed again. RollBackAdd leaves _RollbackInfo as it was, so
			// those annotations are still present.
			if (_WasRolledBack)
			{
				rollbackInfo = (Hashtable) _RollbackInfo;
				annotations = (Hashtable) rollbackInfo["Annotations"];

				foreach (DiagramObject o in annotations.Keys)
					Diagram.ContainingDocument.AddAnnotation(o, (Annotation) annotations[o]);

				foreach (DiagramObjectCollection group in _Groups)
					Diagram.Group(group);
			}

			// Annotations present now are recorded for the next redo of this add.
			Hashtable annotations2 = new Hashtable();
			foreach (DiagramObject o in Objects)
				if (o.Annotation != null)
					annotations2[o] = o.Annotation;

			Hashtable rollbackInfo2 = new Hashtable();
			rollbackInfo2["Annotations"] = annotations2;
			_RollbackInfo = rollbackInfo2;
		}

		/// <summary>
		/// Removes the objects and zeroes the offset. The objects keep their moved positions, so a
		/// redo adds them back in place instead of moving them by the offset again.
		/// </summary>
		private void RollBackAdd()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;

			Diagram.DiagramObjects.RemoveRange(Objects);
			MovementOffset = new SizeF(0, 0);
		}

		/// <summary>
		/// Snapshots annotations and both group maps before removal, so that rollback can restore
		/// all three.
		/// </summary>
		private void CommitDelete()
		{
			Hashtable annotations = new Hashtable();
			foreach (DiagramObject o in Objects)
				if (o.Annotation != null)
					annotations[o] = o.Annotation;

			Hashtable rollbackInfo = new Hashtable();
			rollbackInfo["Annotations"] = annotations;
			rollbackInfo["ObjectsToGroupId"] = this.CopyObjectsToGroupId();
			rollbackInfo["GroupIdToObjects"] = this.CopyGroupIdToObjects();
			_RollbackInfo = rollbackInfo;

			Diagram.DiagramObjects.RemoveRange(Objects);
		}

		/// <summary>
		/// Runs the same reference check as CommitAdd; if any reference is gone, nothing is
		/// restored.
		/// </summary>
		private void RollBackDelete()
		{
			foreach (DiagramObject o in Objects)
			{
				if (o is Quaratia.Ubiquity.DocumentModel.Objects.ReferenceDiagramObject)
				{
					Quaratia.Ubiquity.DocumentModel.Objects.ReferenceDiagramObject reference = (Quaratia.Ubiquity.DocumentModel.Objects.ReferenceDiagramObject) o;
					Reference refObject = reference.ContainedReference;
					if (!((DesignDocument) _Diagram.ContainingDocument).ReferenceLibrary.HasReference(refObject))
					{
						MessageBox.Show("The reference no longer exists.\r\nThis action cannot be completed.");
						return;
					}
				}
			}

			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;

			// Objects are added back first, then the group maps are replaced and the annotations
			// attached again.
			Diagram.DiagramObjects.AddRange(Objects);
			Diagram.ObjectsToGroupId = (Hashtable) rollbackInfo["ObjectsToGroupId"];
			Diagram.GroupIdToObjects = (Hashtable) rollbackInfo["GroupIdToObjects"];

			Hashtable annotations = (Hashtable) rollbackInfo["Annotations"];
			foreach (DiagramObject o in annotations.Keys)
				Diagram.ContainingDocument.AddAnnotation(o, (Annotation) annotations[o]);
		}

		/// <summary>
		/// Each resize box's MovementOffset drives the object's Resize. For each object, the commit
		/// records a table that maps each box to its offset before resizing.
		/// </summary>
		private void CommitResize()
		{
			Hashtable rollbackInfo;
			// RollBackResize leaves negated offsets on the boxes, so a redo first writes the
			// stored offsets back and then resizes again.
			if (_WasRolledBack)
			{
				rollbackInfo = (Hashtable) _RollbackInfo;
				foreach (DiagramObject o in _Objects)
				{
					Hashtable objectOffsets = (Hashtable) rollbackInfo[o];
					foreach (ResizeBox b in o.ResizeBoxes)
						b.MovementOffset = (DualSize) objectOffsets[b];
				}
			}


			rollbackInfo = new Hashtable();
			foreach (DiagramObject o in _Objects)
			{
				Hashtable objectOffsets = new Hashtable();
				rollbackInfo[o] = objectOffsets;

				foreach (ResizeBox b in o.ResizeBoxes)
					objectOffsets[b] = b.MovementOffset;

				o.Resize();
			}

			_RollbackInfo = rollbackInfo;
		}

		/// <summary>
		/// Sets each box's offset to the negative of the stored one and resizes again; a stored (4,
		/// -2) becomes (-4, 2).
		/// </summary>
		private void RollBackResize()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			foreach (DiagramObject o in _Objects)
			{
				Hashtable objectOffsets = (Hashtable) rollbackInfo[o];
				foreach (ResizeBox b in objectOffsets.Keys)
				{
					DualSize previousOffset = (DualSize) objectOffsets[b];
					previousOffset.Width = - previousOffset.Width;
					previousOffset.Height = - previousOffset.Height;
					b.MovementOffset = previousOffset;
				}
				o.Resize();
			}
		}

		/// <summary>
		/// Records the offset used for each object; rollback moves by its negative, so (10, 5) is
		/// undone by (-10, -5).
		/// </summary>
		private void CommitMove()
		{
			Hashtable rollbackInfo = new Hashtable();
			foreach (DiagramObject o in _Objects)
			{
				rollbackInfo[o] = MovementOffset;
				o.Move(MovementOffset);
			}
			_RollbackInfo = rollbackInfo;
		}

		private void RollBackMove()
		{
			Hashtable rollbackInfo = (Hashtable) _RollbackInfo;
			// Walks the objects recorded at commit time, not the current Objects collection.
			foreach (DiagramObject o in rollbackInfo.Keys)
			{
				SizeF sizeF = (SizeF) rollbackInfo[o];
				sizeF.Width = - sizeF.Width;
				sizeF.Height = - sizeF.Height;
				o.Move(sizeF);
			}
		}
	}
}
