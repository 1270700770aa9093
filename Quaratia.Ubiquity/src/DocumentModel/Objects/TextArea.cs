/*
 * Draws a plain text object as a sunken, white, word-wrapped Courier New box with a painted
 * vertical scrollbar. The text area shrinks by the scrollbar width so text stays clear of it. HTML
 * output is a TEXTAREA element with base and font styles.
 */
using System;
using System.Text;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
	/// <summary>
	/// These two signatures match the two constructors below.
	/// </summary>
	[PersistableConstructor( new Type[]{typeof(PersistableDocument)} ) ]
    [PersistableConstructor( new Type[]{typeof(PersistableDocument), typeof(Guid)} ) ]
    public class TextArea : PlainTextObject
    {
		public TextArea( PersistableDocument doc ) : base( doc ) 
		{
			FillColor			= Color.White	;
			Wordwrap			= true			;
			HorizontalAlignment	= StringAlignment.Near;
			VerticalAlignment	= StringAlignment.Near;
			Font				= new Font( "Courier New", 10 ); 
		}
		public TextArea( PersistableDocument doc, Guid id ) : base( doc, id ) {}

		// Converts the system scrollbar width from device pixels to world units and removes it
		// from the width. The rectangle is based on Rectangle, not MovedRectangle.
		public override DualRectangle GetTextRectangle( Graphics gfx )
		{
			DualSize 			deviceScrollbarSize	= new DualSize( SystemInformation.VerticalScrollBarWidth, 0 ) ;
			DualSize 			worldScrollbarSize	= DrawingFunctions.TransformSize( CoordinateSpace.World, CoordinateSpace.Device, deviceScrollbarSize, gfx );
			DualRectangle		rect			= Rectangle;
			rect.Width							-= worldScrollbarSize.Width;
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
<TEXTAREA id={0} style=""{1}; {3}"">{2}</TEXTAREA>
";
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
			// Converts to device pixels and grows the rectangle by one pixel in each direction
			// before drawing with the transform reset.
			Rectangle	rct							= (Rectangle) DrawingFunctions.TransformRectangle( CoordinateSpace.Device, CoordinateSpace.World, rect, gfx );
			rct.Width++;
			rct.Height++;

			GraphicsState		gst				= gfx.Save();
			gfx.PageUnit						= GraphicsUnit.Pixel;

			gfx.ResetTransform();
			gfx.FillRectangle( FillBrush, rct );

			// normal border
			ControlPaint.DrawBorder3D( gfx, rct, Border3DStyle.Sunken );

			// scrollbar border
			DualSize			brdSiz						= (DualSize) SystemInformation.Border3DSize;
			int					sclWid						= SystemInformation.VerticalScrollBarWidth;
			// The scrollbar sits just inside the right and top and bottom borders. For example,
			// with X 10, width 200, border 2 and scrollbar 17, its X is 191.
			DualRectangle 		scl							= new DualRectangle( 
				rct.X + rct.Width  - brdSiz.Width  - sclWid,
				rct.Y             + brdSiz.Height,
				sclWid,
				rct.Height - 2 * brdSiz.Height
				);

			// fill it
			gfx.FillRectangle( _ScrollbarBrush, scl );

			
			// up arrow
			DualRectangle 		upr							= new DualRectangle( scl.X, scl.Y, scl.Width, scl.Width );
			// The buttons are squares whose side equals the scrollbar width, placed at the top and
			// bottom ends.
			ControlPaint.DrawScrollButton( gfx, upr, ScrollButton.Up, ButtonState.Normal );

			// down arrow
			DualRectangle 		dwr							= new DualRectangle( scl.X, scl.Bottom - scl.Width, scl.Width, scl.Width );
			ControlPaint.DrawScrollButton( gfx, dwr, ScrollButton.Down, ButtonState.Normal );

			gfx.Restore( gst );
		}

		static Brush _ScrollbarBrush = new HatchBrush( 
			HatchStyle.Percent50, 
			SystemColors.ScrollBar, 
			Color.White
			) ;

		public override string TypeName		{ get { return "Quaratia:DiagramObject:TextArea"; } }
    }
}
