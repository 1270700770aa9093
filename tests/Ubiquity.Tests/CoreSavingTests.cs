/*
 * Builds a document with four pages, placed widgets, an annotated and grouped box, a hyperlink to
 * another page, a library reference used on two pages and a template applied to a page. It then
 * saves the document to XML, parses that text into a fresh XmlDocument and loads it. The asserts
 * check that every feature comes back on new objects. They also check that cross-links point at
 * the loaded instances rather than the originals.
 */
using System;
using System.Collections;
using System.Xml;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.Libraries;
using Xunit;

namespace Ubiquity.Tests
{
	public class CoreSavingTests
	{
		[Fact]
		public void XmlSaveAndLoadKeepPagesObjectsAnnotationsLinksReferencesAndTemplates()
		{
			DesignDocument doc = CoreSetup.NewDocument();
			doc.Name = "Shop";
			// DepthFirstPageList puts the root first, so pages[0] is the home page. The loaded
			// list names the pages Home, then Page 1 to Page 3.
			Page[] pages = doc.DepthFirstPageList;
			Page home = pages[0];

			// Place's four numbers are the box's left, top, width and height; the same
			// RectangleF(1, 2, 3, 1.5) is expected back after loading.
			RectangleObject box = CoreSetup.Place(new RectangleObject(doc), home, 1, 2, 3, 1.5f);
			Hyperlink link = CoreSetup.Place(new Hyperlink(doc), home, 1, 4, 2, 0.3f);
			link.Text = "Next";
			Annotation ann = doc.Annotate(box);
			ann.Label = "A";
			// Owner is declared as a Text property on the annotation's key before any value is
			// set; after loading, GetPropertyValue must still return Ann.
			ann.EffectivePropertyKey.AddProperty("Owner", DocumentDataType.Text);
			ann.SetPropertyValue("Owner", "Ann");
			link.AddLink().AddTarget().Hyperlink = "page://" + pages[2].UniqueIdentifier;
			home.Diagram.Group(new DiagramObjectCollection(new DiagramObject[] { box, link }));

			Reference header = new Reference(doc);
			header.Name = "Header";
			Quaratia.Ubiquity.DocumentModel.Objects.Button inHeader = new Quaratia.Ubiquity.DocumentModel.Objects.Button(doc);
			header.Diagram.DiagramObjects.Add(inHeader);
			ReferenceLibraryElement rle = new ReferenceLibraryElement(doc);
			rle.ContainedReference = header;
			doc.ReferenceLibrary.AddElement(rle);
			rle.Name = "Header";
			pages[1].Diagram.DiagramObjects.Add(new ReferenceDiagramObject(header, doc));
			pages[3].Diagram.DiagramObjects.Add(new TemplateDiagramObject(header, doc));

			Template frame = new Template(doc);
			frame.Name = "Frame";
			frame.Diagram.DiagramObjects.Add(new RectangleObject(doc));
			TemplateLibraryElement tle = new TemplateLibraryElement(doc);
			tle.ContainedTemplate = frame;
			doc.TemplateLibrary.AddElement(tle);
			tle.Name = "Frame";
			new DiagramEdit(DiagramEditAction.SetTemplate, pages[2].Diagram, new DiagramObjectCollection()) { ActiveTemplate = frame }.Commit();

			XmlDocument saved = new XmlDocument();
			new XmlDocumentSavingContext(doc, saved).Save();
			XmlDocument file = new XmlDocument();
			// Reparsing the saved text means the load sees only what serialisation wrote, not the
			// in-memory XmlDocument.
			file.LoadXml(saved.OuterXml);
			DesignDocument loaded = new XmlDocumentLoadingContext(file).Load();

			Assert.NotSame(doc, loaded);
			Assert.Equal("Shop", loaded.Name);
			Page[] lp = loaded.DepthFirstPageList;
			Assert.Equal(new[] { "Home", "Page 1", "Page 2", "Page 3" }, Array.ConvertAll(lp, p => p.Name));

			DiagramObjectCollection homeObjects = lp[0].Diagram.DiagramObjects;
			RectangleObject lbox = Assert.IsType<RectangleObject>(homeObjects[0]);
			Hyperlink llink = Assert.IsType<Hyperlink>(homeObjects[1]);
			Assert.NotSame(box, lbox);
			Assert.Equal(new System.Drawing.RectangleF(1, 2, 3, 1.5f), (System.Drawing.RectangleF) lbox.Rectangle);
			Assert.Same(lp[0].Diagram, lbox.ContainingDiagram);
			Assert.Equal("Next", llink.Text);
			Assert.Equal("A", lbox.Annotation.Label);
			Assert.Equal("Ann", lbox.Annotation.GetPropertyValue("Owner"));
			Assert.Equal("Page 2.html", llink.GetEditingLink().Targets[0].HyperlinkDisplay);
			// Each object maps to an ArrayList of group ids. Equal first ids show that the Group
			// call survived the round trip.
			Assert.Equal(((ArrayList) lp[0].Diagram.ObjectsToGroupId[lbox])[0], ((ArrayList) lp[0].Diagram.ObjectsToGroupId[llink])[0]);
			// AnnLinkListArray lists exactly the annotated box and the linked hyperlink, box
			// first.
			Assert.Equal(new DiagramObject[] { lbox, llink }, lp[0].Diagram.AnnLinkListArray);

			ReferenceLibraryElement lrle = (ReferenceLibraryElement) Assert.Single(loaded.ReferenceLibrary.Elements);
			Assert.Equal(header.ReferenceIdentifier, lrle.ContainedReference.ReferenceIdentifier);
			Assert.Same(lrle.ContainedReference, loaded.GetReference(header.ReferenceIdentifier));
			ReferenceDiagramObject lrdo = Assert.IsType<ReferenceDiagramObject>(Assert.Single(lp[1].Diagram.DiagramObjects));
			Assert.Same(lrle.ContainedReference, lrdo.ContainedReference);
			Assert.IsType<Quaratia.Ubiquity.DocumentModel.Objects.Button>(Assert.Single(lrdo.ContainedReference.Diagram.DiagramObjects));
			// Page 3 also holds a TemplateDiagramObject over the same header, yet ReferenceInUse
			// reports Page 1, where the ReferenceDiagramObject sits.
			Assert.Equal("Page 1", loaded.ReferenceInUse(lrle));
			lrle.Name = "Top";
			// Renaming the loaded element must re-key the library's name lookup.
			Assert.Same(lrle, loaded.ReferenceLibrary.GetLibraryElement("Top"));
			TemplateDiagramObject ltdo = Assert.IsType<TemplateDiagramObject>(Assert.Single(lp[3].Diagram.DiagramObjects));
			Assert.Same(lrle.ContainedReference, ltdo.ContainedReference);

			TemplateLibraryElement ltle = (TemplateLibraryElement) loaded.TemplateLibrary.GetLibraryElement("Frame");
			Assert.Same(ltle.ContainedTemplate, lp[2].Diagram.ActiveTemplate);
			Assert.Single(ltle.ContainedTemplate.Diagram.DiagramObjects);
			Assert.Equal("Page 2", loaded.TemplateInUse(ltle));
		}
	}
}
