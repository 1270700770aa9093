// Stand-in for DevExpress.XtraPrinting (printable controls that lay themselves out as bricks in
// named areas, and a printing system that collects the bricks and prints them), written from the
// calls in the tree list (001), not from DevExpress's code. Brick rectangles are in document units
// (1/300 inch), as the tree list's bricks expect.
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using System.Windows.Forms;

namespace DevExpress.XtraPrinting {
	public interface IBrick {
		void Draw(Graphics g, RectangleF rect);
	}

	/// <summary>
	/// Marks a brick that screen readers may read; it adds no members.
	/// </summary>
	public interface IAccessible { }

	public interface IPrintingSystem { }
	public interface ILink { }

	/// <summary>
	/// Where a printable control puts the bricks of one area, at rectangles inside the page's
	/// client width.
	/// </summary>
	public interface IBrickGraphics {
		IBrick DrawBrick(IBrick brick, RectangleF rect);
		SizeF ClientPageSize { get; }
	}

	public interface IBasePrintable {
		void Initialize(IPrintingSystem ps, ILink link);
		void CreateArea(string areaName, IBrickGraphics graph);
	}

	public interface IPrintable : IBasePrintable {
		void AcceptChanges();
		void RejectChanges();
		void ShowHelp();
		bool SupportsHelp();
		bool HasPropertyEditor();
		UserControl PropertyEditorControl { get; }
	}

	public class GraphicsUnitConverter {
		static float PerInch(GraphicsUnit unit) {
			switch(unit) {
				case GraphicsUnit.Document: return 300f;
				case GraphicsUnit.Inch: return 1f;
				case GraphicsUnit.Millimeter: return 25.4f;
				case GraphicsUnit.Point: return 72f;
				case GraphicsUnit.Display: return 100f;
			}
			return 96f;
		}
		public static float Convert(float value, GraphicsUnit from, GraphicsUnit to) {
			return value * PerInch(to) / PerInch(from);
		}
	}

	/// <summary>
	/// The bricks of a document, stacked area after area down the page.
	/// </summary>
	public class BrickGraphics : IBrickGraphics {
		internal ArrayList bricks = new ArrayList(), rects = new ArrayList();
		internal float offsetY = 0, areaBottom = 0;
		SizeF clientPageSize;
		public BrickGraphics(SizeF clientPageSize) { this.clientPageSize = clientPageSize; }
		public SizeF ClientPageSize { get { return clientPageSize; } }
		public IBrick DrawBrick(IBrick brick, RectangleF rect) {
			rect.Offset(0, offsetY);
			bricks.Add(brick);
			rects.Add(rect);
			areaBottom = Math.Max(areaBottom, rect.Bottom);
			return brick;
		}
	}

	/// <summary>
	/// Builds a document from a printable control and prints it page by page.
	/// </summary>
	public class PrintingSystem : IPrintingSystem, ILink {
		static readonly string[] areas = new string[] { "ReportHeader", "PageHeader", "DetailHeader", "Detail", "DetailFooter", "PageFooter", "ReportFooter" };
		BrickGraphics graph;
		PrintDocument printDocument = new PrintDocument();
		int printedBrick;

		public PrintingSystem() {
			printDocument.PrintPage += new PrintPageEventHandler(OnPrintPage);
		}
		public PrintDocument PrintDocument { get { return printDocument; } }
		public int BrickCount { get { return graph == null ? 0 : graph.bricks.Count; } }

		public void CreateDocument(IBasePrintable printable) {
			// A Letter page less half-inch margins, in document units.
			graph = new BrickGraphics(new SizeF(7.5f * 300, 10f * 300));
			printable.Initialize(this, this);
			foreach(string area in areas) {
				graph.offsetY = graph.areaBottom;
				printable.CreateArea(area, graph);
			}
			IPrintable p = printable as IPrintable;
			if(p != null) p.AcceptChanges();
		}
		/// <summary>
		/// Draws the whole document, from its top, on one surface.
		/// </summary>
		public void Draw(Graphics g) {
			if(graph == null) return;
			for(int i = 0; i < graph.bricks.Count; i++)
				((IBrick)graph.bricks[i]).Draw(g, (RectangleF)graph.rects[i]);
		}
		public void Print() {
			printedBrick = 0;
			printDocument.Print();
		}
		/// <summary>
		/// Each page takes the bricks that fit below the previous page's; a brick taller than a
		/// page goes on a page of its own.
		/// </summary>
		void OnPrintPage(object sender, PrintPageEventArgs e) {
			if(graph == null) return;
			float top = printedBrick < graph.rects.Count ? ((RectangleF)graph.rects[printedBrick]).Top : 0;
			float pageHeight = graph.ClientPageSize.Height;
			GraphicsState state = e.Graphics.Save();
			e.Graphics.PageUnit = GraphicsUnit.Pixel;
			e.Graphics.TranslateTransform(e.MarginBounds.Left * e.Graphics.DpiX / 100f, e.MarginBounds.Top * e.Graphics.DpiY / 100f);
			int first = printedBrick;
			while(printedBrick < graph.rects.Count) {
				RectangleF r = (RectangleF)graph.rects[printedBrick];
				if(r.Bottom - top > pageHeight && printedBrick > first) break;
				r.Offset(0, -top);
				((IBrick)graph.bricks[printedBrick]).Draw(e.Graphics, r);
				printedBrick++;
			}
			e.Graphics.Restore(state);
			e.HasMorePages = printedBrick < graph.rects.Count;
		}
	}
}

namespace DevExpress.XtraPrinting.Links {
	// The tree list imports this namespace; nothing in it is called.
	internal class NamespaceHolder { }
}
