/*
 * Keeps a page tree and a hashtable that maps each tree node to its Page. Pages are created
 * through ChildAdded events. The handler is attached to the tree and then to every node it makes a
 * page for, so nodes at any depth get a page. PageExists and Save check the tree's flattened list,
 * so table entries for nodes no longer in the tree are skipped.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Security;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class Sitemap : PersistableObject
	{
		private Tree _Tree;
		private Hashtable _NodeTable = new Hashtable(); // node => Page

		#region Constructors

		public Sitemap(PersistableDocument doc) : base(doc)
		{
			_Tree = new Tree(doc);
			_Tree.ChildAdded+=new NodeEventHandler(Node_ChildAdded);
		}
		/// <summary>
		/// Loading constructor; Load sets the tree and rebuilds the table and its handlers.
		/// </summary>
		public Sitemap(PersistableDocument doc, Guid id) : base(doc,id) {}

		#endregion

		#region Properties

		public Tree Tree
		{
			get { return _Tree; }
		}

		#endregion

		#region Handlers
		
		private void Node_ChildAdded(object sender, NodeEventArgs e)
		{
			Node node = e.Node;
			// The null check keeps a node that already has a page from getting a second page or
			// duplicate handlers.
			if(_NodeTable[node]==null)
			{
				_NodeTable[node] = new Page(this.ContainingDocument);
				node.ChildAdded += new NodeEventHandler(Node_ChildAdded);
				node.Removed += new NodeEventHandler(Node_Removed);
			}
		}

		private void Node_Removed(object sender, NodeEventArgs e)
		{

		}

		#endregion

		public Page RootPage { get { return GetPage(Tree.Children[0]); } }
		public Page GetPage(Node n) { return (Page)_NodeTable[n]; }
		/// <summary>
		/// Linear search comparing each page's UniqueIdentifier text with id; returns null when
		/// none matches.
		/// </summary>
		public Page GetPageByID(string id) {
			foreach(Page p in _NodeTable.Values)
				if(p.UniqueIdentifier.ToString().Equals(id))
					return p;
			// fell through
			return null;
		}

		/// <summary>
		/// Tries Page 1 through Page 9999 and returns the first name no page in the tree uses; if
		/// all are taken it returns Page 9999.
		/// </summary>
		public string GetUniquePageName()
		{
			string s = "";
			for(int i=1; i<10000; i++)
			{
				s = "Page " + i.ToString();
				if(!this.PageExists(s)) 
					return s;
			}
			return s;
		}

		public bool PageExists(string name)
		{
			foreach(Node n in _NodeTable.Keys)
			{
				if(_Tree.AllArrayList.Contains(n))
				{
					Page p = (Page)_NodeTable[n];
					if(p.Name.Equals(name))
						return true;
				}
			}
			return false;
		}

		public bool HasPages { get { return !(_Tree.IsLeafNode); } }

		#region Saving and Loading

		public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			KeyedDictionary tbl = new KeyedDictionary(ctx.DocumentContext);
			ctx.SaveEntry("node-table", tbl);
			foreach(Node n in _NodeTable.Keys)
			{
				ArrayList flatTree = _Tree.AllArrayList;
				if(flatTree.Contains(n))
					tbl.SaveEntry(new ObjectReference(n, ctx.DocumentContext), new ObjectReference((PersistableObject)_NodeTable[n], ctx.DocumentContext));
			}

			ctx.SaveEntry("tree", new ObjectReference(_Tree, ctx.DocumentContext));
		}

		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			KeyedDictionary tbl = (KeyedDictionary)ctx.GetEntry("node-table");
			foreach(Keyable k in tbl.Keys)
			{
				_NodeTable[((ObjectReference)k).ReferredObject] = ((ObjectReference)tbl.GetEntry(k)).ReferredObject;				   
				Node n = (Node)((ObjectReference)k).ReferredObject;
				_NodeTable[n] = (Page)((ObjectReference)tbl.GetEntry(k)).ReferredObject;
				// Handlers are not saved, so each loaded node is subscribed again here, and the
				// tree itself is subscribed below.
				n.ChildAdded+=new NodeEventHandler(Node_ChildAdded);
			}
			_Tree = (Tree)((ObjectReference)ctx.GetEntry("tree")).ReferredObject;
			_Tree.ChildAdded+=new NodeEventHandler(Node_ChildAdded);
		}

		public override string TypeName { get { return "Quaratia:Sitemap"; } }

		#endregion

	}
}
