/*
 * A rich text object that always auto-sizes, offers no text edit capabilities and paints nothing
 * itself on a Graphics beyond what the base class draws. For HTML output it either converts its
 * RTF to HTML inside an absolutely positioned DIV, or, when hrc.RichTextAsImage is set, emits
 * markup that shows a PNG named after the script object id. Both forms get their position and size
 * from GetBaseStyles, in inches.
 */
using System;
using System.Text        ;
using System.Drawing     ;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.Windows.Forms;

using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.RichText;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
    public class RichTextPanel : RichTextObject
    {
		static	RichTextBox _RICH_TEXT_EDITOR = new RichTextBox() ;

		public RichTextPanel( PersistableDocument doc ) : base( doc ) {}
		public RichTextPanel( PersistableDocument doc, Guid id ) : base( doc, id ) {}

		/// <summary>
		/// Keeps the top-left corner and reduces width and height by twice the border size. For
		/// example, a 3in × 1in panel with a 0.05in border gives 2.9in × 0.9in.
		/// </summary>
		public override DualRectangle GetTextRectangle( Graphics gfx )
		{
			DualRectangle		rect			= MovedRectangle;
			DualSize			borderSize		= GetWorldBorderSize( gfx );
			rect.Width							-= 2 * borderSize.Width;
			rect.Height							-= 2 * borderSize.Height;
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
			if ( !hrc.RichTextAsImage )
				hrc.Html.AppendFormat( string.Format( @"
<DIV id={0} style=""{1}; font-family:Arial"">
{2}
</DIV>
",
					hrc.CurrentScriptObjectId,
					GetBaseStyles( hrc.Parent ),
					GenerateRichTextHtml()
					) ) ;
			else
			{
				// A throwaway RichTextBox supplies a Graphics only so GetTextEditorRectangle can
				// be called. The Graphics is disposed right after.
				RichTextBox			rtb				= new RichTextBox();
				Graphics			gfx				= rtb.CreateGraphics();
				DualRectangle 		rect			= GetTextEditorRectangle( gfx );
				gfx.Dispose()	;

				StringBuilder		b				= hrc.Html;
				const string		htmlTemplate	= @"
<span id={0} style=""{1}"">
<span style=""position:absolute;left:0px;top:0px;width:{2};height:{3};
filter:progid:DXImageTransform.Microsoft.AlphaImageLoader(src='{4}',sizingMethod='scale');
""><img style=""filter:progid:DXImageTransform.Microsoft.Alpha(opacity=0);"" 
src=""{4}"" border=""0"" alt=""""></span>
</span>
";

				b.Append( string.Format( htmlTemplate, 
					hrc.CurrentScriptObjectId,
					this.GetBaseStyles(hrc.Parent),
					rect.Width.ToString(CultureInfo.InvariantCulture) + "in",
					rect.Height.ToString(CultureInfo.InvariantCulture) + "in",
					hrc.ResourcePath + @"\" + hrc.CurrentScriptObjectId + ".png"
					) );
			}
		}

		/// <summary>
		/// Builds inline CSS with invariant-culture numbers in inches. When there is a parent, the
		/// left and top values shift by its rectangle. For a ReferenceDiagramObject parent they
		/// also subtract the referenced diagram's bounding rectangle. For example, with Left 2,
		/// bounds left 0.5 and parent left 3, the result is 4.5.
		/// </summary>
		public override string GetBaseStyles( DiagramObject parent )
		{
			RichTextBox			rtb				= new RichTextBox();
			Graphics			gfx				= rtb.CreateGraphics();
			DualRectangle 		rect			= GetTextEditorRectangle( gfx );
			gfx.Dispose()	;

			// For a non-null parent that is not a ReferenceDiagramObject these bounds stay at 0,0,
			// so the offset is just the parent's Left and Top.
			DualRectangle		parBounds		= new DualRectangle( 0, 0, 1, 1 ) ;
			if ( parent is ReferenceDiagramObject )
			{
				ReferenceDiagramObject	rfp	= (ReferenceDiagramObject)parent;
				parBounds					= rfp.ContainedReference.Diagram.DiagramObjects.BoundingRectangle;
			}

			const string	stylesTemplate		= 
				"position:absolute; left:{0}in; top:{1}in; width:{2}in; height:{3}in; {4}; {5}; text-align:{6} " ;
			return string.Format( CultureInfo.InvariantCulture, stylesTemplate,
				parent == null ? rect.Left : rect.Left - parBounds.Left + parent.Rectangle.Left,
				parent == null ? rect.Top  : rect.Top  - parBounds.Top  + parent.Rectangle.Top,
				rect.Width,
				rect.Height,
				BorderWidth >= 0         ? GetBorderStyles()     : "",
				FillColor != Color.Transparent ? GetBackgroundStyles() : "",
				GetTextAlignment()
				) ;
		}

		/// <summary>
		/// Converts Rtf to HTML and doubles every brace so the text passes the second format pass
		/// in Render unchanged.
		/// </summary>
		string GenerateRichTextHtml()
		{
			RtfToHtml rth = new RtfToHtml();
			
			string	rtf		= Rtf;
			string	exhypen	= "";
			string	htmltxt = rth.rtf2html3( ref rtf, ref exhypen );

			return htmltxt.Replace( "{", "{{" ).Replace( "}", "}}" ) ;
		}

		public override void RenderMove( DiagramRenderingContext ctx )
		{
			if ( ctx.Type == DiagramRenderType.Graphics ) RenderMove( (Graphics) ctx.Context );
		}

		void Render( Graphics gfx )   { Render( gfx, Rectangle      ); }
		void RenderMove( Graphics gfx ) { Render( gfx, MovedRectangle ); }
		void Render( Graphics gfx, RectangleF rect )
		{
		}

		public override string TypeName { get { return "Quaratia:DiagramObject:RichTextPanel" ; } }

		public override bool AutoSize { get { return true; } }

		public override TextEditCapabilities TextEditCapabilities { get { return TextEditCapabilities.None ; } }
	}
}
