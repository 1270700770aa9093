// Stand-in for DevExpress.XtraPrinting (printable controls that lay themselves out as bricks in
// named areas, and the pixel/document unit conversion they use), written from the calls in the
// tree list (001), not from DevExpress's code. Brick rectangles are in document units (1/300 inch),
// as the tree list's bricks expect.
using System.Drawing;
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
			return unit == GraphicsUnit.Document ? 300f : 96f;
		}
		public static float Convert(float value, GraphicsUnit from, GraphicsUnit to) {
			return value * PerInch(to) / PerInch(from);
		}
	}
}

namespace DevExpress.XtraPrinting.Links {
	// The tree list imports this namespace; nothing in it is called.
	internal class NamespaceHolder { }
}
