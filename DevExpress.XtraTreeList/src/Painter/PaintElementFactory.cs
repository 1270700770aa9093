/*
 * Supplies the footer cell border painter and the column header painter for each paint style; both
 * are built once from a look-and-feel when the factory is constructed. The base constructor calls
 * the creation methods, so overrides run before the derived constructor bodies and may rely only
 * on the look-and-feel field, which is assigned first. The flat style draws footer borders with
 * its own painter, while the ultra-flat and 3D styles reuse the look-and-feel's border painter.
 */
using System.Drawing;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.Utils.Drawing;
using DevExpress.XtraTreeList.Internal;

namespace DevExpress.XtraTreeList.Painter {
	public abstract class PaintElementFactory {
		protected UserLookAndFeel _lookAndFeel;
		BorderPainter footerCellBorderPainter;
		HeaderObjectPainter headerPainter;

		protected abstract BorderPainter CreateFooterCellBorderPainter();

		protected PaintElementFactory(UserLookAndFeel lookAndFeel)	{
			_lookAndFeel = lookAndFeel;
			// Both painters are cached here, so later reads of the properties return these same
			// instances.
			footerCellBorderPainter = CreateFooterCellBorderPainter();
			headerPainter = CreateHeaderPainter();
		}

		protected virtual HeaderObjectPainter CreateHeaderPainter () {
			return _lookAndFeel.Painter.Header;
		}
		
		public BorderPainter FooterCellBorderPainter { get { return footerCellBorderPainter; } }

		public HeaderObjectPainter HeaderPainter { get { return headerPainter; } }
	}

	public class FlatPaintElementFactory : PaintElementFactory {
		public FlatPaintElementFactory(UserLookAndFeel lookAndFeel) : base(lookAndFeel) {}

		protected override BorderPainter CreateFooterCellBorderPainter() {
			return new FlatFooterCellBorderPainter();
		}
	}

	public class UltraFlatPaintElementFactory : PaintElementFactory {
		public UltraFlatPaintElementFactory (UserLookAndFeel lookAndFeel) : base(lookAndFeel) {}

		protected override BorderPainter CreateFooterCellBorderPainter() {
			return _lookAndFeel.Painter.Border;
		}
	}

	public class Style3DPaintElementFactory : PaintElementFactory {		
		public Style3DPaintElementFactory (UserLookAndFeel lookAndFeel) : base(lookAndFeel) {}

		protected override BorderPainter CreateFooterCellBorderPainter() {
			return _lookAndFeel.Painter.Border;
		}
	}

	/// <summary>
	/// Outlines the footer cell bounds with the dark and light-light brushes built from the paint
	/// arguments.
	/// </summary>
	public class FlatFooterCellBorderPainter : BorderPainter {
		public override void DrawObject(ObjectInfoArgs e) {
			BBrushes br = new BBrushes(e);
			Rectangle r = e.Bounds;
			FlatButtonObjectPainter.DrawFlatBounds(e, r, br.Dark, br.LightLight);
		}
	}
}
