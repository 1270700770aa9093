/*
 * A single-line text field whose default constructor sets a white fill, no word wrap and near
 * alignment. The editor rectangle is inset from the base editor rectangle. Render draws either
 * graphics or HTML by context type, then always calls base.Render. HTML output is an INPUT element
 * whose value attribute holds the text. Graphics output fills the box and draws a sunken 3D
 * border.
 */
using System        ;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Text   ;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
	/// <summary>
	/// Single-line input field; word wrap is off.
	/// </summary>
	[PersistableConstructor( new Type[]{typeof(PersistableDocument)} ) ]
	[PersistableConstructor( new Type[]{typeof(PersistableDocument), typeof(Guid)} ) ]
    public class TextBox : PlainTextObject
    {
		public TextBox( PersistableDocument doc ) : base( doc ) 
		{
			FillColor			= Color.White	;
			Wordwrap			= false			;
			HorizontalAlignment	= StringAlignment.Near;
			VerticalAlignment	= StringAlignment.Near;
		}
		// Sets none of the defaults above, so the base values stay.
		public TextBox( PersistableDocument doc, Guid id ) : base( doc, id ) {}

		public override DualRectangle GetTextEditorRectangle( Graphics gfx )
		{
			// Insets the editor by two device pixels on each side so it sits inside the sunken 3D
			// border.
			DualSize 			deviceBorderSize	= new DualSize( 2, 2 ) ;
			// Converts the two-pixel size into world units for the current graphics transform, so
			// the inset stays two pixels at any scale.
			DualSize 			worldBorderSize	= DrawingFunctions.TransformSize( CoordinateSpace.World, CoordinateSpace.Device, deviceBorderSize, gfx );
			DualRectangle		rect			= base.GetTextEditorRectangle( gfx );
			rect.X								+= worldBorderSize.Width ;
			rect.Y								+= worldBorderSize.Height;
			// Subtracting twice keeps the inset on both sides. For example, a world border of 0.02
			// on a rectangle at X 0 and width 1.0 gives X 0.02 and width 0.96.
			rect.Width							-= 2 * worldBorderSize.Width;
			rect.Height							-= 2 * worldBorderSize.Height;
			return rect;
		}
		public override void Render( DiagramRenderingContext ctx )
		{
			if ( ctx.Type == DiagramRenderType.Graphics )
				Render( (Graphics) ctx.Context );
			else if ( ctx.Type == DiagramRenderType.Html ) 
				Render( (HtmlRenderingContext) ctx.Context ) ;
			base.Render( ctx );
		}
		private void Render( HtmlRenderingContext hrc )
		{
			StringBuilder		sb				= hrc.Html;
			const string		template		= @"
<INPUT id={0} type=text value=""{2}"" style=""{1}; {3}"">
";
			// The filled template is parsed again by AppendFormat, so the id, styles and text must
			// not leave unmatched braces in it.
			sb.AppendFormat( string.Format( template, hrc.CurrentScriptObjectId, GetBaseStyles( hrc.Parent ), TextAsHtml, GetFontStyles() ) );
		}
		public override void RenderMove( DiagramRenderingContext ctx )
		{
			if ( ctx.Type == DiagramRenderType.Graphics ) RenderMove( (Graphics) ctx.Context );
		}
		private void Render( Graphics gfx ) { Render( gfx, Rectangle      ); }
		private void RenderMove( Graphics gfx ) { Render( gfx, MovedRectangle ); }
		private void Render( Graphics gfx, RectangleF rect )
		{
			// The border is drawn in device pixels, but the fill is drawn in world space with the
			// untransformed rectangle.
			Rectangle	rct							= (Rectangle) DrawingFunctions.TransformRectangle( CoordinateSpace.Device, CoordinateSpace.World, rect, gfx );
			// Grows the border rectangle by one pixel on each axis so the right and bottom edges
			// fall inside the box.
			rct.Width++								;
			rct.Height++							;

			gfx.FillRectangle( FillBrush, rect );
			DrawingFunctions.DrawBorder3D( gfx, rct, Border3DStyle.Sunken );
		}

		public override string TypeName		{ get { return "Quaratia:DiagramObject:TextBox"; } }
	}
}
