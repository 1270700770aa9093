using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.Collections;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;

namespace Quaratia.Ubiquity.DocumentModel
{
	/// <summary>
	/// The canvas of a page, template or reference: its objects in stacking order, the template
	/// drawn beneath them, the groups, and the footnote list of annotated or linked objects.
	/// </summary>
	/// <remarks>
	/// ObjectsToGroupId maps each grouped object to the ids of its groups, innermost first, so the
	/// last id is its outermost group. GroupIdToObjects maps a group id to its members.
	/// </remarks>
	public class Diagram : PersistableObject
	{
		private const float _FOOTNOTE_SIZE = 0.16f;
		private const float _BITMAP_DPI = 96f;

		private DiagramObjectCollection _DiagramObjects;
		private Template _ActiveTemplate;
		private bool _AllowTemplates;
		private bool _ShowFootnotes;
		private Hashtable _ObjectsToGroupId = new Hashtable();
		private Hashtable _GroupIdToObjects = new Hashtable();
		private ArrayList _AnnLinkList = new ArrayList();

		public event EventHandler AnnLinkListUpdated;

		public Diagram(bool allowTemplates, PersistableDocument doc) : this(allowTemplates, doc, new DiagramObjectCollection())
		{
		}

		/// <summary>
		/// The objects are drawn by this diagram but keep their own containing diagram, so a
		/// diagram built around another page's objects can render them without taking them over.
		/// </summary>
		public Diagram(bool allowTemplates, PersistableDocument doc, DiagramObjectCollection objects) : base(doc)
		{
			_AllowTemplates = allowTemplates;
			_DiagramObjects = objects;
			AttachDiagramObjectEvents();
		}

		/// <summary>
		/// Loading constructor; Load fills the objects.
		/// </summary>
		public Diagram(PersistableDocument doc, Guid id) : base(doc, id)
		{
		}

		public override string TypeName
		{
			get
			{
				return "Quaratia:Diagram";
			}
		}

		#region Properties

		public DiagramObjectCollection DiagramObjects
		{
			get
			{
				return _DiagramObjects;
			}
			set
			{
				_DiagramObjects = value;
			}
		}

		/// <summary>
		/// The template drawn under the objects; only a diagram that allows templates takes one.
		/// </summary>
		public Template ActiveTemplate
		{
			get
			{
				return _ActiveTemplate;
			}
			set
			{
				if (value != null && !_AllowTemplates)
					throw new InvalidOperationException("This diagram does not take a template.");
				_ActiveTemplate = value;
			}
		}

		public Hashtable ObjectsToGroupId
		{
			get
			{
				return _ObjectsToGroupId;
			}
			set
			{
				_ObjectsToGroupId = value;
			}
		}

		public Hashtable GroupIdToObjects
		{
			get
			{
				return _GroupIdToObjects;
			}
			set
			{
				_GroupIdToObjects = value;
			}
		}

		/// <summary>
		/// Whether the diagram takes a template (a page's does; a reference's or template's does not).
		/// </summary>
		public bool AllowTemplates
		{
			get
			{
				return _AllowTemplates;
			}
		}

		/// <summary>
		/// Whether Render numbers the objects of the footnote list.
		/// </summary>
		public bool ShowFootnotes
		{
			get
			{
				return _ShowFootnotes;
			}
			set
			{
				_ShowFootnotes = value;
			}
		}

		/// <summary>
		/// The rectangle around all objects; empty when there are none.
		/// </summary>
		public DualRectangle Bounds
		{
			get
			{
				if (_DiagramObjects.Count == 0)
					return new DualRectangle(0, 0, 0, 0);
				return (DualRectangle) _DiagramObjects.BoundingRectangle;
			}
		}

		#endregion

		#region Object events

		/// <summary>
		/// Follows additions to and removals from the current collection. Call it again after
		/// DiagramObjects is replaced.
		/// </summary>
		public void AttachDiagramObjectEvents()
		{
			_DiagramObjects.Inserted -= new CollectionChangedEventHandler(DiagramObjects_Inserted);
			_DiagramObjects.Removed -= new CollectionChangedEventHandler(DiagramObjects_Removed);
			_DiagramObjects.Inserted += new CollectionChangedEventHandler(DiagramObjects_Inserted);
			_DiagramObjects.Removed += new CollectionChangedEventHandler(DiagramObjects_Removed);
			foreach (DiagramObject obj in _DiagramObjects)
			{
				obj.FirstTargetChanged -= new EventHandler(DiagramObject_FirstTargetChanged);
				obj.FirstTargetChanged += new EventHandler(DiagramObject_FirstTargetChanged);
			}
		}

		/// <summary>
		/// Makes every object in the current collection belong to this diagram and refreshes the
		/// footnote list, after the collection has been replaced.
		/// </summary>
		public void ResetVisibleObjects()
		{
			foreach (DiagramObject obj in _DiagramObjects)
				if (obj.ContainingDiagram != this)
					obj.SetContainer(this);
			UpdateAnnLinkList();
		}

		private void DiagramObjects_Inserted(object sender, CollectionChangedEventArgs e)
		{
			((DiagramObject) e.Value).SetContainer(this);
			((DiagramObject) e.Value).FirstTargetChanged += new EventHandler(DiagramObject_FirstTargetChanged);
			UpdateAnnLinkList();
		}

		/// <summary>
		/// A stacking change takes an object out and puts it back, so group membership is left
		/// alone here; the edits that delete objects keep the group tables themselves.
		/// </summary>
		private void DiagramObjects_Removed(object sender, CollectionChangedEventArgs e)
		{
			DiagramObject obj = (DiagramObject) e.Value;
			if (obj.ContainingDiagram == this && !_DiagramObjects.Contains(obj))
				obj.SetContainer(null);
			obj.FirstTargetChanged -= new EventHandler(DiagramObject_FirstTargetChanged);
			UpdateAnnLinkList();
		}

		/// <summary>
		/// A first link target added, removed or renamed gives or takes a footnote, or changes the
		/// list's Link column.
		/// </summary>
		private void DiagramObject_FirstTargetChanged(object sender, EventArgs e)
		{
			UpdateAnnLinkList();
		}

		#endregion

		#region Groups

		/// <summary>
		/// Puts the objects in a new group, which becomes the outermost group of each.
		/// </summary>
		public void Group(DiagramObjectCollection objects)
		{
			Guid groupId = Guid.NewGuid();
			foreach (DiagramObject obj in objects)
			{
				ArrayList groups = _ObjectsToGroupId[obj] as ArrayList;
				if (groups == null)
				{
					groups = new ArrayList();
					_ObjectsToGroupId[obj] = groups;
				}
				groups.Add(groupId);
			}
			_GroupIdToObjects[groupId] = objects.Clone();
		}

		/// <summary>
		/// Dissolves the outermost group of each object; inner groups stay.
		/// </summary>
		public void UnGroup(DiagramObjectCollection objects)
		{
			foreach (DiagramObject obj in objects)
			{
				ArrayList groups = _ObjectsToGroupId[obj] as ArrayList;
				if (groups == null)
					continue;
				object groupId = groups[groups.Count - 1];
				DiagramObjectCollection members = _GroupIdToObjects[groupId] as DiagramObjectCollection;
				if (members != null)
				{
					foreach (DiagramObject member in members)
						RemoveGroupId(member, groupId);
					_GroupIdToObjects.Remove(groupId);
				}
				else
					RemoveGroupId(obj, groupId);
			}
		}

		private void RemoveGroupId(DiagramObject obj, object groupId)
		{
			ArrayList groups = _ObjectsToGroupId[obj] as ArrayList;
			if (groups == null)
				return;
			groups.Remove(groupId);
			// An object in no group has no entry, which is how callers tell it is ungrouped.
			if (groups.Count == 0)
				_ObjectsToGroupId.Remove(obj);
		}

		#endregion

		#region Footnotes (annotated and linked objects)

		/// <summary>
		/// The annotated or linked objects in footnote order.
		/// </summary>
		public DiagramObjectCollection AnnLinkList
		{
			get
			{
				return new DiagramObjectCollection(AnnLinkListArray);
			}
		}

		public DiagramObject[] AnnLinkListArray
		{
			get
			{
				SyncAnnLinkList();
				return (DiagramObject[]) _AnnLinkList.ToArray(typeof(DiagramObject));
			}
		}

		/// <summary>
		/// Drops objects that left the diagram or lost their annotation and links, appends new ones
		/// in stacking order, and raises AnnLinkListUpdated.
		/// </summary>
		public void UpdateAnnLinkList()
		{
			SyncAnnLinkList();
			OnAnnLinkListUpdated(EventArgs.Empty);
		}

		/// <summary>
		/// Moves the footnote at index by delta places; a move past either end does nothing.
		/// </summary>
		public void MoveObject(int index, int delta)
		{
			SyncAnnLinkList();
			int newIndex = index + delta;
			if (index < 0 || index >= _AnnLinkList.Count || newIndex < 0 || newIndex >= _AnnLinkList.Count)
				return;
			object obj = _AnnLinkList[index];
			_AnnLinkList.RemoveAt(index);
			_AnnLinkList.Insert(newIndex, obj);
			OnAnnLinkListUpdated(EventArgs.Empty);
		}

		private static bool HasFootnote(DiagramObject obj)
		{
			return obj.Annotation != null || obj.HasLinks(true);
		}

		private void SyncAnnLinkList()
		{
			for (int i = _AnnLinkList.Count - 1; i >= 0; i--)
			{
				DiagramObject obj = (DiagramObject) _AnnLinkList[i];
				if (!_DiagramObjects.Contains(obj) || !HasFootnote(obj))
					_AnnLinkList.RemoveAt(i);
			}
			foreach (DiagramObject obj in _DiagramObjects)
				if (HasFootnote(obj) && !_AnnLinkList.Contains(obj))
					_AnnLinkList.Add(obj);
		}

		protected virtual void OnAnnLinkListUpdated(EventArgs e)
		{
			if (AnnLinkListUpdated != null)
				AnnLinkListUpdated(this, e);
		}

		#endregion

		#region Rendering

		/// <summary>
		/// Renders the template's objects, masked as fixed when the context asks for it, then the
		/// diagram's own objects, then the footnote numbers when ShowFootnotes is set. For HTML,
		/// each object is made the context's current object before it renders.
		/// </summary>
		public void Render(DiagramRenderingContext ctx)
		{
			if (_ActiveTemplate != null)
			{
				bool templateMode = ctx.TemplateMode;
				ctx.TemplateMode = true;
				foreach (DiagramObject obj in _ActiveTemplate.Diagram.DiagramObjects)
					RenderObject(obj, ctx);
				ctx.TemplateMode = templateMode;
			}

			foreach (DiagramObject obj in _DiagramObjects)
				RenderObject(obj, ctx);

			if (_ShowFootnotes && ctx.Type == DiagramRenderType.Graphics)
				RenderFootnotes((Graphics) ctx.Context);
		}

		private static void RenderObject(DiagramObject obj, DiagramRenderingContext ctx)
		{
			if (ctx.Type == DiagramRenderType.Html)
				((HtmlRenderingContext) ctx.Context).CurrentObject = obj;
			obj.Render(ctx);
		}

		/// <summary>
		/// Draws each footnote's number in a small box at the top-left corner of its object.
		/// </summary>
		private void RenderFootnotes(Graphics gfx)
		{
			DiagramObject[] objs = AnnLinkListArray;
			using (Font font = new Font("Arial", 7f))
			using (StringFormat format = new StringFormat())
			{
				format.Alignment = StringAlignment.Center;
				format.LineAlignment = StringAlignment.Center;
				for (int i = 0; i < objs.Length; i++)
				{
					DualRectangle r = objs[i].Rectangle;
					RectangleF box = new RectangleF(r.X - _FOOTNOTE_SIZE / 2, r.Y - _FOOTNOTE_SIZE / 2, _FOOTNOTE_SIZE, _FOOTNOTE_SIZE);
					gfx.FillRectangle(Brushes.Yellow, box);
					DrawingFunctions.DrawString(gfx, (i + 1).ToString(), font, Brushes.Black, box, format);
				}
			}
		}

		/// <summary>
		/// Renders the diagram into a 96 dpi bitmap without masks. With crop the bitmap covers only
		/// the objects; without it, it starts at the page origin. The template is drawn and counted
		/// only with includeTemplate.
		/// </summary>
		public Image RenderBitmap(bool crop, bool includeTemplate)
		{
			Template template = _ActiveTemplate;
			RectangleF area = RectangleF.Empty;
			if (_DiagramObjects.Count > 0)
				area = _DiagramObjects.BoundingRectangle;
			if (includeTemplate && template != null && template.Diagram.DiagramObjects.Count > 0)
				area = area.IsEmpty ? template.Diagram.DiagramObjects.BoundingRectangle : RectangleF.Union(area, template.Diagram.DiagramObjects.BoundingRectangle);
			if (_ShowFootnotes)
				area.Inflate(_FOOTNOTE_SIZE / 2, _FOOTNOTE_SIZE / 2);
			if (!crop)
				area = RectangleF.FromLTRB(0, 0, System.Math.Max(area.Right, 0), System.Math.Max(area.Bottom, 0));

			int width = System.Math.Max(1, (int) System.Math.Ceiling(area.Width * _BITMAP_DPI) + 1);
			int height = System.Math.Max(1, (int) System.Math.Ceiling(area.Height * _BITMAP_DPI) + 1);
			Bitmap bitmap = new Bitmap(width, height);
			bitmap.SetResolution(_BITMAP_DPI, _BITMAP_DPI);
			using (Graphics gfx = Graphics.FromImage(bitmap))
			{
				gfx.Clear(Color.White);
				gfx.PageUnit = GraphicsUnit.Inch;
				gfx.TranslateTransform(-area.X, -area.Y);
				if (!includeTemplate)
					_ActiveTemplate = null;
				try
				{
					Render(new DiagramRenderingContext(gfx, DiagramRenderType.Graphics, false, false));
				}
				finally
				{
					_ActiveTemplate = template;
				}
			}
			return bitmap;
		}

		#endregion

		#region Copy, clear, drag data

		/// <summary>
		/// Copies the diagram with copies of its objects into doc; groups and footnote order follow
		/// the copies. The template is shared.
		/// </summary>
		public Diagram Copy(PersistableDocument doc)
		{
			Diagram copy = (Diagram) CopyToDocument(doc);
			Hashtable oldToNew = new Hashtable();
			copy._DiagramObjects = _DiagramObjects.DeepCopy(doc, oldToNew);
			copy._ObjectsToGroupId = new Hashtable();
			foreach (DiagramObject obj in _ObjectsToGroupId.Keys)
				if (oldToNew.ContainsKey(obj))
					copy._ObjectsToGroupId[oldToNew[obj]] = ((ArrayList) _ObjectsToGroupId[obj]).Clone();
			copy._GroupIdToObjects = new Hashtable();
			foreach (object groupId in _GroupIdToObjects.Keys)
			{
				DiagramObjectCollection members = new DiagramObjectCollection();
				foreach (DiagramObject obj in (DiagramObjectCollection) _GroupIdToObjects[groupId])
					if (oldToNew.ContainsKey(obj))
						members.Add((DiagramObject) oldToNew[obj]);
				copy._GroupIdToObjects[groupId] = members;
			}
			copy._AnnLinkList = new ArrayList();
			foreach (DiagramObject obj in _AnnLinkList)
				if (oldToNew.ContainsKey(obj))
					copy._AnnLinkList.Add(oldToNew[obj]);
			copy.AnnLinkListUpdated = null;
			copy.AttachDiagramObjectEvents();
			foreach (DiagramObject obj in copy._DiagramObjects)
				obj.SetContainer(copy);
			return copy;
		}

		/// <summary>
		/// Removes every object and group.
		/// </summary>
		public void Clear()
		{
			foreach (DiagramObject obj in _DiagramObjects)
				if (obj.ContainingDiagram == this)
					obj.SetContainer(null);
			_DiagramObjects.Clear();
			_ObjectsToGroupId.Clear();
			_GroupIdToObjects.Clear();
			UpdateAnnLinkList();
		}

		/// <summary>
		/// Drag data holding the objects under the DiagramObjectCollection type.
		/// </summary>
		public IDataObject GetDataObject()
		{
			IDataObject data = new DataObject();
			data.SetData(typeof(DiagramObjectCollection), _DiagramObjects.Clone());
			return data;
		}

		#endregion

		#region Saving and Loading

		public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			OrderedList objects = new OrderedList(ctx.DocumentContext);
			ctx.SaveEntry("diagram-objects", objects);
			foreach (DiagramObject obj in _DiagramObjects)
				objects.SaveEntry(new ObjectReference(obj, ctx.DocumentContext));
			ctx.SaveEntry("active-template", new ObjectReference(_ActiveTemplate, ctx.DocumentContext));
			ctx.SaveEntry("allow-templates", new Scalar(_AllowTemplates.ToString(), ctx.DocumentContext));
			ctx.SaveEntry("show-footnotes", new Scalar(_ShowFootnotes.ToString(), ctx.DocumentContext));

			// Each object's group ids are written in order, innermost first.
			KeyedDictionary objectGroups = new KeyedDictionary(ctx.DocumentContext);
			ctx.SaveEntry("object-groups", objectGroups);
			foreach (DiagramObject obj in _ObjectsToGroupId.Keys)
			{
				OrderedList ids = new OrderedList(ctx.DocumentContext);
				foreach (object groupId in (ArrayList) _ObjectsToGroupId[obj])
					ids.SaveEntry(new Scalar(groupId.ToString(), ctx.DocumentContext));
				objectGroups.SaveEntry(new ObjectReference(obj, ctx.DocumentContext), ids);
			}
			KeyedDictionary groupMembers = new KeyedDictionary(ctx.DocumentContext);
			ctx.SaveEntry("group-members", groupMembers);
			foreach (object groupId in _GroupIdToObjects.Keys)
			{
				OrderedList members = new OrderedList(ctx.DocumentContext);
				foreach (DiagramObject obj in (DiagramObjectCollection) _GroupIdToObjects[groupId])
					members.SaveEntry(new ObjectReference(obj, ctx.DocumentContext));
				groupMembers.SaveEntry(groupId.ToString(), members);
			}

			OrderedList footnotes = new OrderedList(ctx.DocumentContext);
			ctx.SaveEntry("ann-link-list", footnotes);
			foreach (DiagramObject obj in _AnnLinkList)
				footnotes.SaveEntry(new ObjectReference(obj, ctx.DocumentContext));
		}

		/// <summary>
		/// The objects may not have loaded their own data yet, so nothing here reads them; the
		/// footnote list is checked against them when it is next read.
		/// </summary>
		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			_DiagramObjects = new DiagramObjectCollection();
			foreach (ObjectReference r in ((OrderedList) ctx.GetEntry("diagram-objects")).Entries)
				_DiagramObjects.Add((DiagramObject) r.ReferredObject);
			_ActiveTemplate = (Template) ((ObjectReference) ctx.GetEntry("active-template")).ReferredObject;
			_AllowTemplates = ((Scalar) ctx.GetEntry("allow-templates")).Value.Equals(true.ToString());
			_ShowFootnotes = ((Scalar) ctx.GetEntry("show-footnotes")).Value.Equals(true.ToString());

			KeyedDictionary objectGroups = (KeyedDictionary) ctx.GetEntry("object-groups");
			foreach (ObjectReference key in objectGroups.Keys)
			{
				ArrayList ids = new ArrayList();
				foreach (Scalar id in ((OrderedList) objectGroups.GetEntry(key)).Entries)
					ids.Add(new Guid((string) id.Value));
				_ObjectsToGroupId[key.ReferredObject] = ids;
			}
			KeyedDictionary groupMembers = (KeyedDictionary) ctx.GetEntry("group-members");
			foreach (Scalar key in groupMembers.Keys)
			{
				DiagramObjectCollection members = new DiagramObjectCollection();
				foreach (ObjectReference r in ((OrderedList) groupMembers.GetEntry(key)).Entries)
					members.Add((DiagramObject) r.ReferredObject);
				_GroupIdToObjects[new Guid((string) key.Value)] = members;
			}

			foreach (ObjectReference r in ((OrderedList) ctx.GetEntry("ann-link-list")).Entries)
				_AnnLinkList.Add(r.ReferredObject);

			AttachDiagramObjectEvents();
		}

		#endregion
	}
}
