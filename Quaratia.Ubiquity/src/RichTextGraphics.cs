/*
 * Measures and draws rich text by sending EM_FORMATRANGE to a RichTextBox, with a Graphics device
 * context used as both render and target device. Rectangles move from the Graphics world space
 * into inches and then into twips (1440 per inch) for the message, and results come back from
 * twips into inches. The parameterless constructor borrows a box from a static pool, and Dispose
 * returns it there. The other constructor uses the caller's box and drops its reference when that
 * box is disposed. Overloads taking an rtf string swap it into the box, run the plain overload,
 * then restore the old Rtf.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Text;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Runtime.InteropServices;

using Quaratia.Ubiquity.Drawing;
using Quaratia.Win32Wrapper;
using Quaratia.Win32Wrapper.Constants;

namespace Quaratia.Ubiquity
{
	public class RichTextGraphics:IDisposable{
		

		#region Static methods

		private static ArrayList _RICH_TEXT_BOX_POOL = new ArrayList();
		/// <summary>
		/// Last in, first out: takes the most recently released box, or creates a new one when the
		/// pool is empty.
		/// </summary>
		private static RichTextBox GetPooledRichTextBox(){
			ArrayList pool = _RICH_TEXT_BOX_POOL;
			if(pool.Count > 0){
				RichTextBox result = pool[pool.Count-1] as RichTextBox;
				pool.RemoveAt( pool.Count-1);
				return result;
			}
			else
				return new RichTextBox();
			
		}
		private static void ReleasePooledRichTextBox( RichTextBox rtb ){
			ArrayList pool =  _RICH_TEXT_BOX_POOL;
			pool.Add( rtb );
		}
		#endregion
		

		private RichTextBox _RichTextBox;
		private bool _DisposeTextBox;
        
		/// <summary>
		/// The chained constructor runs first, subscribing to Disposed and setting the flag false;
		/// this body then sets it true so Dispose returns the box to the pool.
		/// </summary>
		public RichTextGraphics() : this( GetPooledRichTextBox())
		{
			_DisposeTextBox = true;
		}
		
		private bool _Disposed= false;
		private bool _NeedsMessageCleanup = false;
		public RichTextGraphics(RichTextBox box){
			_RichTextBox = box;
			_DisposeTextBox = false; 
			box.Disposed+=new EventHandler(RichTextBox_Disposed);
		}
		~RichTextGraphics(){
			if(!_Disposed)
				Dispose();
		}

		/// <summary>
		/// Clearing the reference makes Dispose skip both the cleanup message and the pool return
		/// for a box that is already gone.
		/// </summary>
		public void RichTextBox_Disposed(object sender, EventArgs e){
			_RichTextBox = null; // clears any references
		}
		
		public void Dispose(){
			if(_RichTextBox != null && !_Disposed){
				_RichTextBox.Disposed-=new EventHandler(RichTextBox_Disposed);
				if(_NeedsMessageCleanup){
					// EM_FORMATRANGE with wParam and lParam both zero frees the formatting
					// information the control cached during earlier measure or draw calls.
					uint sms = User32.SendMessage ( _RichTextBox.Handle, User32.User32Messages.EM_FORMATRANGE, 0, 0);
				}
					
				// Only pooled boxes go back to the pool; a box passed in by the caller stays with
				// the caller.
				if(_DisposeTextBox)
				   ReleasePooledRichTextBox( _RichTextBox );
			}
			_Disposed = true;
		}
		
		private RectangleF GetInchRect(RECT r){
			// Divides twips by 1440, so left=2880 and right=4320 give X=2 and Width=1 inch.
			return new RectangleF( r.left / 1440.0f, r.top / 1440.0f, (r.right-r.left)/1440.0f, (r.bottom - r.top)/1440.0f);
		}
		private RECT GetTwipRect( RectangleF inchRect ){
			RECT res;
			// The cast truncates toward zero, so 1.5 inches becomes 2160 twips.
			res.top = (int)(inchRect.Top * 1440.0f);
			res.bottom = (int)(inchRect.Bottom * 1440.0f);
			res.left = (int)(inchRect.Left * 1440.0f);
			res.right = (int)(inchRect.Right * 1440.0f);
			return res;
		}
		
		private FORMATRANGE GetFormatRange(RectangleF rect, Graphics gfx, int startChar, int endChar){
			
			CHARRANGE chrg;
			chrg.cpMin = startChar ;
			chrg.cpMax = endChar ;
			
			// Converts the rectangle to device pixels under gfx's current transform. The state is
			// then saved, and the transform is reset to plain inches so that converting those
			// pixels back yields inches.
			RectangleF rectPixels = (RectangleF)DrawingFunctions.TransformRectangle( CoordinateSpace.Device, CoordinateSpace.World, rect, gfx );
			GraphicsState gfxState = gfx.Save();
			gfx.ResetTransform();
			gfx.PageUnit = GraphicsUnit.Inch;
			gfx.PageScale = 1.0f ;
			RectangleF rectInches = (RectangleF)DrawingFunctions.TransformRectangle( CoordinateSpace.World,CoordinateSpace.Device, rectPixels, gfx );
			RECT twipRect = GetTwipRect( rectInches );
			
			
			// Clip bounds are read while the page unit is inches with no transform, so the page
			// rectangle is also in inches before the twip conversion.
			RECT outerRect = GetTwipRect( gfx.ClipBounds);

			FORMATRANGE fRange;
			fRange.chrg =  chrg;
			fRange.hdc = System.IntPtr.Zero;
			fRange.hdcTarget = System.IntPtr.Zero;
			fRange.rc = twipRect;
			fRange.rcPage = outerRect;
			// Restore undoes the transform and page-unit changes. The device contexts are left
			// zero for the caller to fill.
			gfx.Restore( gfxState);
			return fRange;
		}
		
		public SizeF MeasureRichText( float width ){
			Graphics gfx = _RichTextBox.CreateGraphics();
			// With the page unit set to inches, width is taken as inches.
			gfx.PageUnit = GraphicsUnit.Inch;
			DualSize results =(DualSize) MeasureRichText( gfx, width);
			gfx.Dispose();
			return results;
		}
		
		public SizeF MeasureRichText( Graphics gfx, float width ){
			// Marks that Dispose must send the cleanup message.
			_NeedsMessageCleanup = true;
			
			// Only the width constrains the text. The control writes the formatted extent back
			// into rc, and that is what gets returned.
			RectangleF rect = new RectangleF(0,0, width, 30);
			FORMATRANGE fRange= GetFormatRange(rect, gfx, 0, _RichTextBox.Text.Length);
			
			int wParam = 0;
			// GetHdc locks the Graphics until ReleaseHdc, so nothing may draw on gfx in between.
			IntPtr hdc = gfx.GetHdc();
			fRange.hdc = hdc;
			fRange.hdcTarget = hdc;
			
			IntPtr lParam = Marshal.AllocCoTaskMem( Marshal.SizeOf(fRange));
			Marshal.StructureToPtr(fRange, lParam, false);
			
			// wParam 0 measures only; nothing is rendered.
			uint result = User32.SendMessage ( _RichTextBox.Handle, User32.User32Messages.EM_FORMATRANGE, (uint)wParam, lParam);
			
			// The struct is copied back from unmanaged memory because the result comes from rc as
			// updated by the message, and the memory is freed only after that copy.
			fRange = (FORMATRANGE)Marshal.PtrToStructure( lParam, typeof(FORMATRANGE) );
			Marshal.FreeCoTaskMem(lParam);

			gfx.ReleaseHdc( hdc );
			// this pulls directly out of an API defined struct, so it gets inches appropriately
			return GetInchRect( fRange.rc ).Size;
		}
		

		public SizeF MeasureRichText( float width, string rtf ){
			Graphics gfx = _RichTextBox.CreateGraphics();
			gfx.PageUnit = GraphicsUnit.Inch;
			DualSize results =(DualSize) MeasureRichText( gfx, width, rtf);
			gfx.Dispose();
			return results;
		}
		public SizeF MeasureRichText( Graphics gfx, float width, string rtf ){
			string oldValue = _RichTextBox.Rtf;
			// The previous Rtf is saved so the box's content is restored after measuring.
			_RichTextBox.Rtf =  rtf;
			SizeF result = MeasureRichText(gfx, width );
			_RichTextBox.Rtf = oldValue;
			return result;
		}

		
		public void DrawRichText( Graphics gfx, RectangleF rect, string rtf ){
			string oldValue = _RichTextBox.Rtf;
			_RichTextBox.Rtf =  rtf;
			DrawRichText(gfx, rect );
			_RichTextBox.Rtf = oldValue;
			
		}
		
		public void DrawRichText( Graphics gfx, RectangleF rect ){
			_NeedsMessageCleanup = true;
			
			
			// first we must set the WS_EX_TRANSPARENT flag on this window, to
			// prevent it from erasing what we just drew on the background
			int oldMask = User32.GetWindowLong( _RichTextBox.Handle, WindowLongConstants.WindowExtendedStyles);
			// OR keeps every other extended style bit while adding WS_EX_TRANSPARENT.
			oldMask |= WindowExtendedStyles.WS_EX_TRANSPARENT;
			User32.SetWindowLong( _RichTextBox.Handle, WindowLongConstants.WindowExtendedStyles, oldMask);
			
			FORMATRANGE fRange= GetFormatRange(rect, gfx, 0, _RichTextBox.Text.Length);
			// The text rendering hint is set before GetHdc, while the Graphics is still usable.
			gfx.TextRenderingHint = TextRenderingHint.SingleBitPerPixel ;

			IntPtr hdc = gfx.GetHdc();
			fRange.hdc = hdc;
			fRange.hdcTarget = hdc;
			
			// A nonzero wParam makes the control render into hdc instead of only measuring.
			int wParam = MessageParameters.TRUE;
			
			IntPtr lParam = Marshal.AllocCoTaskMem( Marshal.SizeOf(fRange));
			Marshal.StructureToPtr(fRange, lParam, false);
                                             
			uint result = User32.SendMessage ( _RichTextBox.Handle, User32.User32Messages.EM_FORMATRANGE, (uint)wParam, lParam);
			// Unlike measuring, nothing is read back, so the block is freed right after the
			// message.
			Marshal.FreeCoTaskMem(lParam);
			gfx.ReleaseHdc( hdc );
			
		}
		
	}
}
