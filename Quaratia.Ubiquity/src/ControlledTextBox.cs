/*
 * A text box that follows a TextEditController. Setting Controller moves this box's change
 * handlers from the old controller to the new one. Each handler copies one controller value onto
 * the box when the two differ: font family, size, bold, italic, underline, font colour, fill
 * colour or horizontal alignment. Font changes build a new Font from the current one. Setting
 * Capabilities raises CapabilitiesChanged.
 */
using System;
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;

namespace Quaratia.Ubiquity
{
	public class ControlledTextBox : EnhancedTextBox, IControlledEditor{
		
		private TextEditController _Controller;
		public TextEditController Controller{
			get { 
				return _Controller; 
			}
			// Detaching first means the old controller no longer drives this box. Setting null
			// only detaches.
			set{
				if(_Controller != null) DetachEvents(_Controller);
				_Controller = value;
				if(value != null) AttachEvents( _Controller );
			}
		}

		/// <summary>
		/// Starts at All, so a box offers every capability until told otherwise.
		/// </summary>
		private TextEditCapabilities _Capabilties = TextEditCapabilities.All;
		public TextEditCapabilities Capabilities{
			get{ return _Capabilties; }
			// Raises CapabilitiesChanged on every set, even when the value does not change.
			set{ _Capabilties = value; OnCapabilitiesChanged( EventArgs.Empty ); }
		}

		#region General Controller Support

		public event EventHandler CapabilitiesChanged;
		
		public ControlledTextBox()
		{
		}

		/// <summary>
		/// Maps Near to Left, Center to Center and Far to Right, and throws for any other value.
		/// </summary>
		private static System.Windows.Forms.HorizontalAlignment GetHorizontalAlignment( StringAlignment s ){
			switch( s ){
			
				case StringAlignment.Near:
					return System.Windows.Forms.HorizontalAlignment.Left;
				case StringAlignment.Center:
					return System.Windows.Forms.HorizontalAlignment.Center;
				case StringAlignment.Far:
					return System.Windows.Forms.HorizontalAlignment.Right;
				default:
					throw new InvalidOperationException("never will get here");
			}
		}

		public void OnCapabilitiesChanged (EventArgs e)
		{
			if(CapabilitiesChanged != null) CapabilitiesChanged( this, e );
		}
		/// <summary>
		/// Each handler reads the controller through the Controller property, so the controller is
		/// set before the handlers are attached.
		/// </summary>
		private void AttachEvents( TextEditController c ){
			if(c!= null){
				c.FontFamilyNameChanged += new EventHandler(Controller_FontFamilyNameChanged);
				c.FontSizeChanged += new EventHandler(Controller_FontSizeChanged);
				c.BoldChanged += new EventHandler(Controller_BoldChanged);
				c.ItalicChanged +=new EventHandler(Controller_ItalicChanged);
				c.UnderlineChanged += new EventHandler(Controller_UnderlineChanged);
				c.FontColorChanged += new EventHandler(Controller_FontColorChanged);
				c.FillColorChanged += new EventHandler(Controller_FillColorChanged);
				c.FontColorChanged +=new EventHandler(Controller_FontColorChanged);
				c.VerticalAlignmentChanged += new EventHandler(Controller_VerticalAlignmentChanged);
				c.HorizontalAlignmentChanged += new EventHandler(Controller_HorizontalAlignmentChanged);
			}
		}
		private void DetachEvents( TextEditController c){
			if(c!=null){
				c.FontFamilyNameChanged -= new EventHandler(Controller_FontFamilyNameChanged);
				c.FontSizeChanged -= new EventHandler(Controller_FontSizeChanged);
				c.BoldChanged -= new EventHandler(Controller_BoldChanged);
				c.ItalicChanged -=new EventHandler(Controller_ItalicChanged);
				c.UnderlineChanged -= new EventHandler(Controller_UnderlineChanged);
				c.FontColorChanged -= new EventHandler(Controller_FontColorChanged);
				c.FillColorChanged -= new EventHandler(Controller_FillColorChanged);
				c.FontColorChanged -=new EventHandler(Controller_FontColorChanged);
				c.VerticalAlignmentChanged -= new EventHandler(Controller_VerticalAlignmentChanged);
				c.HorizontalAlignmentChanged -= new EventHandler(Controller_HorizontalAlignmentChanged);
			}
		}

		void Controller_FillColorChanged(object sender, EventArgs e){
			if(FillColor != Controller.FillColor)
				FillColor = Controller.FillColor;
		}
		void Controller_FontColorChanged(object sender, EventArgs e){
			if(this.ForeColor != Controller.FontColor)
				this.ForeColor = Controller.FontColor;
		}
		void Controller_VerticalAlignmentChanged(object sender, EventArgs e){}

		/// <summary>
		/// The names are compared with string.Equals, which is ordinal and case-sensitive. The new
		/// font keeps the current size in points and the current style.
		/// </summary>
		void Controller_FontFamilyNameChanged (object sender, EventArgs e)
		{
			Font f = this.Font;
			if(!Controller.FontFamilyName.Equals( f.FontFamily.Name ))
				this.Font = new Font( Controller.FontFamilyName, f.SizeInPoints, f.Style );
		}
	
		/// <summary>
		/// The size is compared in points, and the font is rebuilt with the same family and style.
		/// </summary>
		void Controller_FontSizeChanged (object sender, EventArgs e)
		{
			Font f = this.Font;
			if(Controller.FontSize != f.SizeInPoints)
				this.Font = new Font( f.FontFamily.Name, Controller.FontSize, f.Style );
		}
	
		void Controller_BoldChanged (object sender, EventArgs e)
		{
			Font f = this.Font;
			// Example: with style Bold|Italic and the controller's Bold false, clearing the bit
			// leaves Italic. The new font takes the controller's size.
			if(Controller.Bold != f.Bold){
				FontStyle style = f.Style;
				if(Controller.Bold)
					style |= FontStyle.Bold;
				else
					style &= ~FontStyle.Bold;
				
				this.Font = new Font( f.FontFamily.Name, Controller.FontSize, style );
			}
		}
	
		/// <summary>
		/// Sets or clears only the Italic bit, the same way the bold handler treats Bold.
		/// </summary>
		void Controller_ItalicChanged (object sender, EventArgs e)
		{
			Font f = this.Font;
			if(Controller.Italic != f.Italic){
				FontStyle style = f.Style;
				if(Controller.Italic)
					style |= FontStyle.Italic;
				else
					style &= ~FontStyle.Italic;
				
				this.Font = new Font( f.FontFamily.Name, Controller.FontSize, style );
			}
		}
	
		void Controller_UnderlineChanged (object sender, EventArgs e)
		{
			Font f = this.Font;
			// Sets or clears only the Underline bit, with the controller's size.
			if(Controller.Underline != f.Underline){
				FontStyle style = f.Style;
				if(Controller.Underline)
					style |= FontStyle.Underline;
				else
					style &= ~FontStyle.Underline;
				this.Font = new Font( f.FontFamily.Name, Controller.FontSize, style );
			}
		}
	
		/// <summary>
		/// Copies the controller's alignment only when it differs from the box's current one.
		/// </summary>
		void Controller_HorizontalAlignmentChanged(object sender, EventArgs e)
		{
			StringAlignment al = Controller.HorizontalAlignment;
			if(al != this.HorizontalAlignment)
				this.HorizontalAlignment = al;
		}

		#endregion
	}
}
