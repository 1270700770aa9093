/*
 * Holds diagram text as an RTF string plus a cached character count, and edits it in place through
 * one static ControlledRichTextBox that every instance shares. GetEditor loads the object's RTF
 * into that box, positions it over the object and subscribes to its events. Each text change
 * re-measures and moves the box. Hiding the box calls SaveEditorChanges, which wraps the box's
 * content in a RichTextObjectEdit for the diagram editor's undo/redo and then detaches. The same
 * shared box is also used to measure text, to create measuring Graphics and to turn plain text
 * into RTF in the Text setter.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Diagnostics;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.Saving;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
    public abstract class RichTextObject : TextObject
    {
		/// <summary>
		/// Undoable edit that swaps an object's RTF and text length between the values captured at
		/// construction and the box's current content.
		/// </summary>
		protected class RichTextObjectEdit : DiagramObjectEdit
		{
			RichTextObject		_EditedObject			;
			string				_OldRtf					;
			string				_NewRtf					;
			int					_OldTextLength			;
			int					_NewTextLength			;

			/// <summary>
			/// Captures the old values from the object and the new ones from the box. Both must be
			/// read before the caller clears the box. If AutoSize is set, the object is resized
			/// here while it still holds its old text.
			/// </summary>
			public RichTextObjectEdit( RichTextObject rto, System.Windows.Forms.RichTextBox b, Hashtable newValues ) : base( rto, newValues )
			{
				_EditedObject		= rto		;
				_OldRtf				= rto.Rtf	;
				_NewRtf				= b.Rtf		;
				_OldTextLength		= rto._TextLength ;
				_NewTextLength		= b.TextLength ;

				if ( rto.AutoSize ) rto.ResetSize() ;
			}
			public override void Commit()
			{
				// Rtf and _TextLength are set before ResetSize, so the auto-size measurement sees
				// the new content.
				_EditedObject.Rtf		= _NewRtf		;
				_EditedObject._TextLength = _NewTextLength;
				if ( _EditedObject.AutoSize ) _EditedObject.ResetSize() ;
				base.Commit();
			}
			
			public override void RollBack()
			{
				_EditedObject.Rtf		= _OldRtf		;
				_EditedObject._TextLength = _OldTextLength		;
				if ( _EditedObject.AutoSize ) _EditedObject.ResetSize() ;
				base.RollBack();
			}
		}
		const string		_RTF_TEXT_DATA_KEY	= "rtf-text";

		/// <summary>
		/// Used only for measuring, in place of the real RTF when there is no text to measure.
		/// </summary>
		const string		_RTF_SINGLE_CHAR	= "{\\rtf1\\ansi\\ansicpg1252\\deff0\\deflang1033{\\fonttbl{\\f0\\fswiss\\fcharset0 Arial;}}\r\n{\\*\\generator Msftedit 5.41.15.1503;}\\viewkind4\\uc1\\pard\\f0\\fs20 j\\par\r\n}" ;
		const string		_RTF_BLANK			= "{\\rtf1\\ansi\\ansicpg1252\\deff0\\deflang1033{\\fonttbl{\\f0\\fswiss\\fcharset0 Arial;}}\r\n{\\*\\generator Msftedit 5.41.15.1503;}\\viewkind4\\uc1\\pard\\f0\\fs20\\par\r\n}" ;

		/// <summary>
		/// One box for all instances. Its content, event subscriptions and position belong to
		/// whichever object last called GetEditor.
		/// </summary>
		static	ControlledRichTextBox _RTF_EDITOR	= new ControlledRichTextBox();

		/// <summary>
		/// Exists only while editing. It is created in GetEditor and disposed and nulled in
		/// SaveEditorChanges.
		/// </summary>
		RichTextGraphics	_CurrentRtfGraphics;
		IDiagramEditor		_DiagramEditor;
		string				_Rtf;
		/// <summary>
		/// Plain character count of the RTF. GetRichTextSize checks it for zero, and it is saved
		/// alongside the RTF.
		/// </summary>
		int					_TextLength;
		bool				_IsBeingEdited = false;

		public RichTextObject( PersistableDocument doc ) : base( doc ) 
		{
			VerticalAlignment	= StringAlignment.Near		;

			Rtf					= _RTF_BLANK ;
		}
		public RichTextObject( PersistableDocument doc, Guid id ) : base( doc, id ) {}

		public override DualRectangle GetTextRectangle( Graphics gfx )
		{
			return MovedRectangle;
		}

		public override DualRectangle GetTextEditorRectangle( Graphics gfx )
		{
			return GetTextRectangle(gfx);
		}

		/// <summary>
		/// Widens the base invalid area vertically so it includes the aligned text, which may
		/// extend past the object's bounds. For example, a base area with Y 1.0 and Height 0.5 and
		/// text with Y 0.8 and Height 0.9 gives Y 0.8 and Height 0.9.
		/// </summary>
		public override RectangleF GetInvalidRectangle( Graphics gfx, bool selected )
		{
			DualRectangle	rect	= (DualRectangle) base.GetInvalidRectangle( gfx, selected );
			DualRectangle	txtRect	= GetRichTextRectangle( gfx );

			rect.Y				= Math.Min( txtRect.Y,		rect.Y		);
			rect.Height			= Math.Max( txtRect.Height,	rect.Height	);

			return rect;
		}
		public override RectangleF GetInvalidMovedRectangle( Graphics gfx, bool selected )
		{
			DualRectangle	rect	= (DualRectangle) base.GetInvalidMovedRectangle( gfx, selected );
			DualRectangle	txtRect	= GetRichTextRectangle( gfx );

			rect.Y				= Math.Min( txtRect.Y,		rect.Y		);
			rect.Height			= Math.Max( txtRect.Height,	rect.Height	);

			return rect;
		}

		/// <summary>
		/// Measures the text and places that size inside GetTextRectangle using GetAlignedLocation.
		/// </summary>
		protected DualRectangle GetRichTextRectangle( Graphics gfx )
		{
			DualSize	txtSize	= GetRichTextSize( gfx );
			DualPoint	txtLoc	= GetAlignedLocation( GetTextRectangle( gfx ), txtSize );
			return new DualRectangle( txtLoc, txtSize );
		}

		protected DualSize GetRichTextSize( Graphics gfx )
		{
			ControlledRichTextBox	rtb	= _RTF_EDITOR;
			RectangleF			rect	= MovedRectangle;

			// pick out an appropriately-formatted Rtf string with which to measure this
			// text. If it's the editor, use the selected RTF for consistency. If it's
			// not the editor, use the object's Rtf unless it's set to a single character,
			// in which case we want to fake it out by using a blank Rtf.
			DualSize	txtSize	= DualSize.Empty ;

			// While editing with a non-empty box, the live box content is measured. If the box is
			// empty during editing, or the object has no text, the else branch measures
			// _RTF_SINGLE_CHAR instead. So clearing all text still yields a one-line size rather
			// than the size of the stale Rtf.
			if ( _IsBeingEdited && rtb.TextLength > 0 )
			{
				txtSize	= _CurrentRtfGraphics.MeasureRichText( gfx, rect.Width );
			}
			else
			{
				RichTextGraphics	rtg	= new RichTextGraphics();
				
				if ( _IsBeingEdited || _TextLength == 0 )
					txtSize = rtg.MeasureRichText( gfx, rect.Width, _RTF_SINGLE_CHAR ); // single char == 0 length hack
				else
					txtSize = rtg.MeasureRichText( gfx, rect.Width, Rtf ); 
	
				rtg.Dispose();
			}

			return txtSize;
		}

		/// <summary>
		/// Places the shared box in device pixels over the aligned text rectangle, using the
		/// diagram editor's current transform.
		/// </summary>
		void UpdateEditorLocAndSize()
		{
			// first grab the rectangle for the text editor (since its size may differ
			// from that of the object while it's being edited)
			ControlledRichTextBox	rtb	= _RTF_EDITOR;
			Graphics				gfx	= rtb.CreateGraphics();
			_DiagramEditor.ApplyCurrentTransform( gfx );
			
			DualRectangle 			rtbRect	= GetTextEditorRectangle( gfx );
			DualSize 				txtSize	= GetRichTextSize( gfx );
			DualPoint				txtLoc	= GetAlignedLocation( rtbRect, txtSize );

			RectangleF			txtRect	= new RectangleF( txtLoc, txtSize );
			// Converts the world-space rectangle to device pixels, which is what the control's
			// Left, Top, Width and Height use.
			Rectangle			rtbDev	= (Rectangle) DrawingFunctions.TransformRectangle( CoordinateSpace.Device, CoordinateSpace.World, txtRect, gfx );

			// Grows the box by one pixel on the left and right and one at the bottom. For example,
			// a 100×20 rectangle at (50,30) becomes a 102×21 box at (49,30).
			rtb.Left				= rtbDev.X - 1;
			rtb.Top					= rtbDev.Y + 0;
			rtb.Width				= rtbDev.Width + 2;
			rtb.Height				= rtbDev.Height + 1;

			gfx.Dispose()	;

			// make sure it is scrolled all the way up, so we no black boxes
			rtb.SetScrollPosition( 0, 0 );
		}

		public override object GetEditor( IDiagramEditor diagEd, out EditMode mode )
		{
			ControlledRichTextBox	rtb	= _RTF_EDITOR;
			_DiagramEditor			= diagEd;
			
			Graphics				gfx	= rtb.CreateGraphics();
			_DiagramEditor.ApplyCurrentTransform( gfx );

			// Any measuring graphics left from an earlier edit of this object are disposed before
			// new ones are bound to the box.
			if ( _CurrentRtfGraphics != null ) _CurrentRtfGraphics.Dispose() ;
			_CurrentRtfGraphics = new RichTextGraphics( rtb )				 ;

			rtb.DetectUrls			= false;
			// The whole text is selected after loading, so typing replaces it.
			rtb.Rtf					= Rtf ;
			rtb.SelectAll() ;
			rtb.BorderStyle			= BorderStyle.None;
			rtb.ScrollBars			= RichTextBoxScrollBars.None;
			rtb.FillColor			= FillColor ;
			rtb.HideSelection		= false;
			rtb.VisibleChanged		+= new EventHandler(Editor_VisibleChanged);
			rtb.TextChanged			+= new EventHandler(Editor_TextChanged);

			UpdateEditorLocAndSize();

			mode					= EditMode.InPlace;
			// Set last, after UpdateEditorLocAndSize has run, so that first measurement still goes
			// through the non-editing branch.
			_IsBeingEdited			= true ;
			return rtb;
		}

		public virtual void SaveEditorChanges()
		{
			ControlledRichTextBox	rtb	= _RTF_EDITOR;
			
			// The fill colour is passed as an extra property change, so the base edit records it
			// with the text.
			Hashtable			ht	= new Hashtable();
			ht["FillColor"]			= rtb.FillColor;

			DiagramObjectEdit	toe	= new RichTextObjectEdit( this, rtb, ht );
			_DiagramEditor.ApplyEdit( toe );

			// Set editorbox text to zero to avoid
			// the last update appearing in another object.
			rtb.Text				= "" ;

			// Removing a newly created delegate works because delegates compare equal by target
			// and method.
			rtb.VisibleChanged		-= new EventHandler(Editor_VisibleChanged);
			rtb.TextChanged			-= new EventHandler(Editor_TextChanged);

			_CurrentRtfGraphics.Dispose();
			_CurrentRtfGraphics = null;
			_IsBeingEdited			= false;
		}

		void Editor_VisibleChanged(object sender, EventArgs e)
		{
			ControlledRichTextBox rtb = (ControlledRichTextBox) sender;
			if ( !rtb.Visible ) SaveEditorChanges() ;
		}

		void Editor_TextChanged(object sender, EventArgs e)
		{
			UpdateEditorLocAndSize();
		}

		public string Rtf
		{
			get { return _Rtf; }
			set { _Rtf = value; }
		}

		/// <summary>
		/// Write-only. It turns plain text into RTF by loading _RTF_BLANK into the shared box,
		/// appending the text, and reading back the length and RTF. It then empties the box.
		/// </summary>
		public string Text
		{
			set
			{
				Debug.Assert( !_IsBeingEdited, "You should set the text if you're editing." );

				RichTextBox rtb = _RTF_EDITOR;
				rtb.Rtf = _RTF_BLANK;
				rtb.AppendText( value );
				_TextLength = rtb.TextLength ;
				Rtf = rtb.Rtf ;
				rtb.Text = "";
			}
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
		}
		public override void RenderMove( DiagramRenderingContext ctx )
		{
			if ( ctx.Type == DiagramRenderType.Graphics ) RenderMove( (Graphics) ctx.Context );
		}
		private void Render( Graphics gfx ) { Render( gfx, Rectangle      ); }
		private void RenderMove( Graphics gfx ) { Render( gfx, MovedRectangle ); }
		/// <summary>
		/// rect is used only for the background fill. The text position comes from
		/// GetRichTextRectangle, which is based on MovedRectangle.
		/// </summary>
		private void Render( Graphics gfx, RectangleF rect )
		{
			gfx.FillRectangle( FillBrush, rect );

			DualRectangle rct					= GetRichTextRectangle( gfx );
			DualRectangle pxl					= DrawingFunctions.TransformRectangle( CoordinateSpace.Device, CoordinateSpace.World, rct, gfx );
			// The state is saved so the reset transform and pixel units used to draw the RTF at
			// device coordinates can be undone afterwards.
			GraphicsState		gst				= gfx.Save();

			gfx.ResetTransform();
			gfx.PageUnit						= GraphicsUnit.Pixel;
			gfx.PageScale						= 1;
			RichTextGraphics	rtg				= new RichTextGraphics();
			rtg.DrawRichText( gfx, pxl, Rtf );
			rtg.Dispose();
							
			gfx.Restore( gst );
		}

		public override void Save( DocumentSavingContext.ObjectSavingContext ctx )
		{
			base.Save( ctx );
			// The key names must match the ones Load reads.
			ctx.SaveEntry( "text-length",	new Scalar( _TextLength, ctx.DocumentContext )	);
			ctx.SaveEntry( "rtf",			new Scalar( Rtf, ctx.DocumentContext )			);
		}

		public override void Load( DocumentLoadingContext.ObjectLoadingContext ctx )
		{
			base.Load( ctx );
			_TextLength = (int)((Scalar)ctx.GetEntry( "text-length" )).Value		;
			_Rtf		= (string)((Scalar)ctx.GetEntry( "rtf" )).Value		;
		}

		/// <summary>
		/// The width argument is not used. GetRichTextSize takes its width from MovedRectangle and
		/// measures on a Graphics with inch page units.
		/// </summary>
		protected override DualSize GetAutoSize( float width )
		{
			RichTextBox			rtb				= _RTF_EDITOR;
			Graphics			gfx				= rtb.CreateGraphics();

			gfx.PageUnit						= GraphicsUnit.Inch;
			DualSize			rts				= GetRichTextSize( gfx );
			
			gfx.Dispose();
			return rts;
		}
		/// <summary>
		/// Recomputes the size from the current text and applies it with SetSize. Commit and
		/// RollBack call this when AutoSize is set.
		/// </summary>
		public override void ResetSize()
		{
			RichTextBox			rtb				= _RTF_EDITOR;
			Graphics			gfx				= rtb.CreateGraphics();

			gfx.PageUnit						= GraphicsUnit.Inch;
			DualRectangle		trc				= GetTextRectangle( gfx );
			DualSize			siz				= GetAutoSize( trc.Width );
			SetSize( siz );
			
			gfx.Dispose();
		}
    }
}
