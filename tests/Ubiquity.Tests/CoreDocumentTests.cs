/*
 * Exercises the document model without a window: the default pages and libraries of a new
 * document, and edits to the sitemap, diagrams, annotations and links. Each edit object's Commit
 * applies a change and its RollBack undoes it. CoreSetup runs the application setup once before
 * the first document. Its Place helper positions a widget and adds it through a committed Add
 * edit, as the editor does. Rollbacks here run in reverse commit order, so each one starts from
 * the state its own commit left.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.Libraries;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// Starts the application files the way the program does before any document is made. The
	/// settings folder gets a Libraries folder, so no default settings need copying.
	/// </summary>
	internal static class CoreSetup
	{
		/// <summary>
		/// Static, so Initialize runs once for every test in the process.
		/// </summary>
		private static bool _Done;

		public static DesignDocument NewDocument()
		{
			if (!_Done)
			{
				Directory.CreateDirectory(Path.Combine(Application.LocalUserAppDataPath, "Libraries"));
				ApplicationFiles.Initialize();
				_Done = true;
			}
			// Each call returns a separate document; only the setup is shared.
			return new DesignDocument();
		}

		public static T Place<T>(T obj, Page page, float x, float y, float w, float h) where T : RectangularDiagramObject
		{
			// Position and size are in inches, the unit the rendered HTML shows (left:1.5in for x
			// = 1.5).
			obj.Move(new SizeF(x, y));
			obj.SetSize(new DualSize(w, h));
			// Adding through a committed DiagramEdit rather than to the collection directly also
			// sets the object's ContainingDiagram.
			new DiagramEdit(DiagramEditAction.Add, page.Diagram, new DiagramObjectCollection(obj)).Commit();
			return obj;
		}
	}

	public class CoreDocumentTests
	{
		[Fact]
		public void NewDocumentHoldsHomeThreePagesLibrariesAndBlankTemplate()
		{
			DesignDocument doc = CoreSetup.NewDocument();

			// Depth first puts Home before its children.
			Page[] pages = doc.DepthFirstPageList;
			Assert.Equal(new[] { "Home", "Page 1", "Page 2", "Page 3" }, Array.ConvertAll(pages, p => p.Name));
			// Children[0] of the Tree is Home; the Tree root is not a page.
			Assert.Equal(3, doc.Sitemap.Tree.Children[0].NumberChildren);
			Assert.Empty(doc.ReferenceLibrary.Elements);
			// Assert.Single returns the only element, so the cast also checks that the library
			// holds the blank template alone.
			TemplateLibraryElement blank = (TemplateLibraryElement) Assert.Single(doc.TemplateLibrary.Elements);
			Assert.True(blank.IsBlank);
			Assert.Equal("Blank Template", blank.Name);
			Assert.Empty(blank.ContainedTemplate.Diagram.DiagramObjects);
			Assert.Same(doc, doc.Prototype.ContainingDocument);
		}

		[Fact]
		public void SitemapEditsThroughTreeEditAreUndoneByRollBack()
		{
			DesignDocument doc = CoreSetup.NewDocument();
			Node home = doc.Sitemap.Tree.Children[0];
			Node page1 = home.Children[0], page3 = home.Children[2];

			// Adds a child under Page 1 at index 0. NewNode is read only after Commit.
			TreeEdit add = new TreeEdit(TreeEditType.AddNode, page1);
			add.InsertIndex = 0;
			add.Commit();
			Assert.Same(add.NewNode, page1.Children[0]);
			Assert.NotNull(doc.Sitemap.GetPage(add.NewNode));
			// DeepCopy carries the new child along.
			Assert.Equal(1, page1.DeepCopy().NumberChildren);

			// Moves Page 3 under Page 1 at index 1, after the page just added.
			TreeEdit move = new TreeEdit(TreeEditType.MoveNode, page3);
			move.TargetNode = page1;
			move.InsertIndex = 1;
			move.Commit();
			Assert.Same(page3, page1.Children[1]);
			// Page 3 now lies under Page 1, so moving Page 1 into Page 3 is refused with
			// InvalidOperationException, and Page 1 stays under Home.
			TreeEdit intoChild = new TreeEdit(TreeEditType.MoveNode, page1);
			intoChild.TargetNode = page3;
			Assert.Throws<InvalidOperationException>(() => intoChild.Commit());
			Assert.Same(home, page1.ParentNode);

			TreeEdit rename = new TreeEdit(TreeEditType.RenameNode, page1);
			rename.NewName = "Products";
			rename.Commit();
			Assert.True(doc.Sitemap.PageExists("Products"));

			// Deleting Page 1 removes its subtree, moved Page 3 included, so Home keeps only Page
			// 2.
			TreeEdit delete = new TreeEdit(TreeEditType.DeleteNode, page1);
			delete.Commit();
			Assert.Equal(1, home.NumberChildren);

			// Each RollBack expects the state its Commit left, so the order is reversed.
			delete.RollBack();
			rename.RollBack();
			move.RollBack();
			add.RollBack();
			Assert.Equal(new[] { "Home", "Page 1", "Page 2", "Page 3" }, Array.ConvertAll(doc.DepthFirstPageList, p => p.Name));
			Assert.Equal(home, page1.ParentNode);
			Assert.Equal(2, page3.IndexInParent);

			// An edit that was rolled back can be committed again, and it puts the same node back.
			add.Commit();
			Assert.Same(add.NewNode, page1.Children[0]);
		}

		[Fact]
		public void WidgetsZOrderAndGroupsThroughDiagramEditWithUndo()
		{
			DesignDocument doc = CoreSetup.NewDocument();
			Page home = doc.DepthFirstPageList[0];
			Diagram d = home.Diagram;
			// Placed in order, so a, b and c sit at indexes 0, 1 and 2, from back to front.
			RectangleObject a = CoreSetup.Place(new RectangleObject(doc), home, 0, 0, 1, 1);
			Quaratia.Ubiquity.DocumentModel.Objects.Button b = CoreSetup.Place(new Quaratia.Ubiquity.DocumentModel.Objects.Button(doc), home, 0.5f, 0.5f, 1, 0.3f);
			Checkbox c = CoreSetup.Place(new Checkbox(doc), home, 2, 2, 1, 0.3f);
			Assert.Same(d, a.ContainingDiagram);

			// SendToBack puts c at index 0. The point (0.7, 0.7) lies inside a (0 to 1) and inside
			// b (0.5 to 1.5 across, 0.5 to 0.8 down), and the hit test returns b, the front one.
			DiagramEdit back = new DiagramEdit(DiagramEditAction.SendToBack, d, new DiagramObjectCollection(c));
			back.Commit();
			Assert.Same(c, d.DiagramObjects[0]);
			Assert.Same(b, d.DiagramObjects.GetTopObjectAtPoint(new PointF(0.7f, 0.7f)));
			back.RollBack();
			Assert.Same(c, d.DiagramObjects[2]);
			// Two neighbours go back one level together and keep their order, even at the back.
			DiagramObjectCollection pair = new DiagramObjectCollection(new DiagramObject[] { b, c });
			// Starting from a, b, c, the pair passes a and gives b, c, a.
			new DiagramEdit(DiagramEditAction.SendBackward, d, pair).Commit();
			Assert.Equal(new object[] { b, c, a }, new ArrayList(d.DiagramObjects).ToArray());
			new DiagramEdit(DiagramEditAction.SendBackward, d, pair).Commit();
			Assert.Equal(new object[] { b, c, a }, new ArrayList(d.DiagramObjects).ToArray());
			// BringForward moves the pair one step in front of a, which gives a, b, c again.
			new DiagramEdit(DiagramEditAction.BringForward, d, pair).Commit();
			Assert.Equal(new object[] { a, b, c }, new ArrayList(d.DiagramObjects).ToArray());

			// Grouping maps each member to a list of group ids, and each id to its members. Index
			// 0 of a's list is the new group.
			DiagramEdit group = new DiagramEdit(DiagramEditAction.Group, d, new DiagramObjectCollection(new DiagramObject[] { a, b }));
			group.Commit();
			Guid id = (Guid) ((ArrayList) d.ObjectsToGroupId[a])[0];
			Assert.Equal(id, ((ArrayList) d.ObjectsToGroupId[b])[0]);
			Assert.Equal(2, ((DiagramObjectCollection) d.GroupIdToObjects[id]).Count);
			Assert.Null(d.ObjectsToGroupId[c]);

			// Ungroup given only a dissolves the whole group: b loses its id too, and the id table
			// empties.
			DiagramEdit ungroup = new DiagramEdit(DiagramEditAction.Ungroup, d, new DiagramObjectCollection(a));
			ungroup.Commit();
			Assert.Null(d.ObjectsToGroupId[b]);
			Assert.Empty(d.GroupIdToObjects);
			ungroup.RollBack();
			Assert.NotNull(d.ObjectsToGroupId[b]);
			group.RollBack();
			Assert.Empty(d.ObjectsToGroupId);

			// Keys are property names. Each edit sets values by name and restores the replaced
			// ones on RollBack.
			Hashtable values = new Hashtable();
			values["Bold"] = true;
			values["FillColor"] = Color.Red;
			DiagramObjectEdit format = new DiagramObjectEdit(b, values);
			format.Commit();
			Assert.True(b.Bold);
			Assert.Equal(Color.Red, b.FillColor);
			format.RollBack();
			Assert.False(b.Bold);
			Hashtable plain = new Hashtable();
			plain["Bold"] = false;
			// The first part sets Bold and the second clears it. Undoing the parts first-to-last
			// would end on the true from between them, so a false result shows they were undone
			// last-first.
			CompositeEdit twice = new CompositeEdit(new DocumentEdit[] { new DiagramObjectEdit(b, values), new DiagramObjectEdit(b, plain) });
			twice.Commit();
			twice.RollBack();
			Assert.False(b.Bold);

			// Deleting detaches b: the count falls to 2 and ContainingDiagram becomes null.
			// RollBack attaches it again.
			DiagramEdit delete = new DiagramEdit(DiagramEditAction.Delete, d, new DiagramObjectCollection(b));
			delete.Commit();
			Assert.Equal(2, d.DiagramObjects.Count);
			Assert.Null(b.ContainingDiagram);
			delete.RollBack();
			Assert.Same(d, b.ContainingDiagram);
		}

		[Fact]
		public void AnnotationsAndCustomFieldsFollowTheKeyAndTheFootnoteList()
		{
			DesignDocument doc = CoreSetup.NewDocument();
			Page home = doc.DepthFirstPageList[0];
			RectangleObject a = CoreSetup.Place(new RectangleObject(doc), home, 0, 0, 1, 1);
			RectangleObject b = CoreSetup.Place(new RectangleObject(doc), home, 2, 0, 1, 1);
			int updates = 0;
			home.Diagram.AnnLinkListUpdated += delegate { updates++; };

			// b is annotated before a, yet the list below puts a first, because it follows drawing
			// order.
			new DiagramEdit(DiagramEditAction.AddAnnotation, home.Diagram, new DiagramObjectCollection(b)).Commit();
			new DiagramEdit(DiagramEditAction.AddAnnotation, home.Diagram, new DiagramObjectCollection(a)).Commit();
			home.Diagram.UpdateAnnLinkList();
			Assert.Equal(new DiagramObject[] { a, b }, home.Diagram.AnnLinkListArray);
			// Moving a from index 0 to 1 puts it in front of b, and the list follows without
			// another explicit update.
			home.Diagram.MoveObject(0, 1);
			Assert.Equal(new DiagramObject[] { b, a }, home.Diagram.AnnLinkListArray);
			Assert.Equal(2, updates);

			// Fields are declared on the annotation's effective key before any value is set. An
			// undeclared name throws DocumentPropertyException.
			DocumentPropertyKey key = a.Annotation.EffectivePropertyKey;
			key.AddProperty("Owner", DocumentDataType.Text);
			key.AddProperty("Due", DocumentDataType.Date);
			a.Annotation.SetPropertyValue("Owner", "Ann");
			Assert.Equal("Ann", a.Annotation.GetPropertyValue("Owner"));
			Assert.Null(b.Annotation.GetPropertyValue("Owner"));
			Assert.Throws<DocumentPropertyException>(() => a.Annotation.SetPropertyValue("Colour", "red"));

			// A rename keeps stored values under the new name. Deleting the field removes it from
			// the key, which leaves only Due.
			key.RenameProperty("Owner", "Author");
			Assert.Equal("Ann", a.Annotation.GetPropertyValue("Author"));
			key.DeleteProperty("Author");
			Assert.Equal(new[] { "Due" }, key.KeyNames);

			// Removing the annotation also drops a from the footnote list. RollBack brings back an
			// annotation labelled "?".
			DiagramEdit remove = new DiagramEdit(DiagramEditAction.RemoveAnnotation, home.Diagram, new DiagramObjectCollection(a));
			remove.Commit();
			Assert.Null(a.Annotation);
			Assert.Equal(new DiagramObject[] { b }, home.Diagram.AnnLinkListArray);
			remove.RollBack();
			Assert.Equal("?", a.Annotation.Label);
		}

		[Fact]
		public void LinksReachPagesByIdAndOutsideAddresses()
		{
			DesignDocument doc = CoreSetup.NewDocument();
			// Depth first, index 2 is Page 2 (Home, Page 1, Page 2).
			Page home = doc.DepthFirstPageList[0], page2 = doc.DepthFirstPageList[2];
			Hyperlink h = CoreSetup.Place(new Hyperlink(doc), home, 0, 0, 1, 0.3f);
			int changes = 0;
			h.FirstTargetChanged += delegate { changes++; };

			// AddLink gives the hyperlink the link that GetEditingLink returns, and targets are
			// added to that link.
			DiagramEdit addLink = new DiagramEdit(DiagramEditAction.AddLink, home.Diagram, new DiagramObjectCollection(h));
			addLink.Commit();
			Link link = h.GetEditingLink();
			Target toPage = link.AddTarget();
			toPage.Hyperlink = "page://" + page2.UniqueIdentifier;
			Target outside = link.AddTarget();
			outside.Hyperlink = "http://example.org/";
			outside.Text = "Example";

			Assert.True(h.HasLinks(true));
			Assert.Equal("Page 2", toPage.Text);
			Assert.Equal("Page 2.html", toPage.HyperlinkDisplay);
			Assert.Equal("http://example.org/", outside.HyperlinkDisplay);
			// The linked object also enters the diagram's annotation and link list.
			Assert.Same(h, home.Diagram.AnnLinkList[0]);
			// Moves the second target up one place, to the front.
			link.MoveTarget(1, -1);
			Assert.Same(outside, link.Targets[0]);

			// The target holds the page id rather than the name, so renaming the page changes the
			// display at once.
			page2.Name = "Contact";
			Assert.Equal("Contact.html", toPage.HyperlinkDisplay);
			addLink.RollBack();
			Assert.False(h.HasLinks(false));
			// Only a lower bound is checked, not the exact count.
			Assert.True(changes >= 2);
		}
	}
}
