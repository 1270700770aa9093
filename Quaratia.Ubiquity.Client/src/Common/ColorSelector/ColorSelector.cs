/*
 * Builds a colour picker panel that stacks an Auto text button, a grid of colour swatch buttons
 * five to a row, and an Other text button. All of them are radio buttons added straight to the
 * panel, so they form one group and checking one clears the rest. Every button routes its Click to
 * one panel handler. That handler raises ColorSelected with the swatch colour, or AutoSelected or
 * OtherSelected according to the text button's caption. The shared base button paints only a hover
 * or checked box, and each subclass draws its swatch or caption on top after calling the base
 * OnPaint.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;

using DevExpress.Utils;

using Quaratia.Ubiquity.DocumentModel ;

namespace Quaratia.Ubiquity.Client.Common.ColorSelector
{
	/// <summary>
	/// Radio button whose whole look is a flat box: plain when idle, highlight fill on hover,
	/// downed fill when checked. Subclasses draw their content after base.OnPaint so it lands on
	/// top of the box.
	/// </summary>
	public class SelectorButton : RadioButton 
	{
		/// <summary>
		/// Set by mouse enter and leave and read in OnPaint; hover takes precedence over the
		/// checked look.
		/// </summary>
		private bool _IsMouseOver = false ;

		private System.ComponentModel.Container components = null;

		public SelectorButton()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// With UserPaint, AllPaintingInWmPaint and DoubleBuffer together, OnPaint does all the
			// drawing into an off-screen buffer, so the native radio circle is not drawn and
			// hovering does not flicker.
			SetStyle( ControlStyles.UserPaint, true );
			SetStyle( ControlStyles.AllPaintingInWmPaint, true );
			SetStyle( ControlStyles.DoubleBuffer, true );
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}
		
		#region Component Designer generated code
		private void InitializeComponent()
		{
			// 
			// SelectorButton
			// 
			this.Name = "SelectorButton";
		}
		#endregion

		protected override void OnMouseEnter( EventArgs ea )
		{
			_IsMouseOver = true ;
			// Repaint now so the hover box appears at once; the look depends on _IsMouseOver and
			// would otherwise lag until some other repaint.
			Invalidate();
			
			base.OnMouseEnter (ea);
		}

		
		protected override void OnMouseLeave( EventArgs ea )
		{
			_IsMouseOver = false ;
			// Repaint to drop the hover box; a checked button falls back to the downed colour.
			Invalidate();
			base.OnMouseLeave (ea);
		}

		protected override void OnPaint( PaintEventArgs ea )
		{
			Graphics g = ea.Graphics ;

			// Clearing first leaves a plain background for a button that is neither hovered nor
			// checked.
			g.Clear( BackColor );

			// Hover wins over Checked: a checked button under the mouse shows the highlight
			// colour, not the downed one. Width - 1 and Height - 1 keep the one-pixel outline
			// inside the client area.
			if( IsMouseOver )
			{
				g.FillRectangle(
					new SolidBrush( ColorUtils.FlatBarItemHighLightBackColor ),
					0, 0, Width - 1, Height - 1 );
				g.DrawRectangle(
					SystemPens.Highlight, 0, 0, Width - 1, Height - 1 );
			}
			else if( Checked )
			{
				g.FillRectangle(
					new SolidBrush( ColorUtils.FlatBarItemDownedColor),
					0, 0, Width - 1, Height - 1 );
				g.DrawRectangle(
					SystemPens.Highlight, 0, 0, Width - 1, Height - 1 );
			}
		}

		/// <summary>
		/// Read-only; only OnMouseEnter and OnMouseLeave change it.
		/// </summary>
		public bool IsMouseOver
		{
			get
			{
				return _IsMouseOver ;
			}
		}
	}


	/// <summary>
	/// Swatch button: draws its Color as a filled, outlined square inset by PADDING inside the base
	/// box, so the hover or checked fill shows as a frame around it.
	/// </summary>
	public class ColorButton : SelectorButton 
	{
		private const int PADDING = 3 ;

		private Color _Color ;
		/// <summary>
		/// Rebuilt by the Color setter; OnPaint fills with it, so Color must be set before the
		/// button is first painted.
		/// </summary>
		private Brush _ColorBrush ;

		private System.ComponentModel.Container components = null;
		
		public ColorButton()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}
		
		#region Component Designer generated code
		private void InitializeComponent()
		{
			//
			// ColorButton
			// 
			this.Name = "ColorButton";
			this.Size = new Size(18, 18);
		}
		#endregion

		public Color Color 
		{
			get	{ return _Color ; }
			set	
			{
				_Color = value ;
				_ColorBrush = new SolidBrush( value );
				Invalidate();
			}
		}

		protected override void OnPaint ( PaintEventArgs ea )
		{
			base.OnPaint (ea);

			Graphics g = ea.Graphics ;
			// For the default 18 by 18 size, w = h = 18 - 6 - 1 = 11, so the swatch spans pixels 3
			// to 14 and leaves a 3-pixel frame on each side.
			int
				w = this.Width - 2 * PADDING - 1,
				h = this.Height - 2 * PADDING - 1 ;

			g.FillRectangle( _ColorBrush, PADDING, PADDING, w, h );
			g.DrawRectangle( SystemPens.ControlDark, PADDING, PADDING, w, h );
		}
	}
	

	/// <summary>
	/// Carries the chosen swatch colour to ColorSelected handlers; the value is fixed at
	/// construction.
	/// </summary>
	public class ColorSelectedEventArgs
	{
		private Color c ;

		public ColorSelectedEventArgs( Color c )
		{
			this.c = c ;
		}

		public Color Color 
		{
			get	{ return c ; }
		}
	}
	
	public class ColorSelectorPanel : UserControl 
	{
		private const int COLORS_PER_ROW = 5 ;
		private const int TextButtonHeight = 20 ;

        /// <summary>
        /// Grid pitch only: the panel never resizes the swatches, so each keeps its own 18 by 18
        /// size and a 2-pixel gap separates them.
        /// </summary>
        private static Size ColorButtonSize = new Size(20, 20);
        /// <summary>
        /// Read when each panel is constructed, one swatch per entry in array order, filled left to
        /// right five per row; the 90 entries make 18 full rows. The layout maths uses Length /
        /// COLORS_PER_ROW, and that integer division counts only full rows.
        /// </summary>
        public static Color[] Colors = { Color.FromArgb(0x35, 0x86, 0xd0), Color.FromArgb(0x75, 0xa8, 0xdf),
                                           Color.FromArgb(0xba, 0xd0, 0xe8), Color.FromArgb(0x4d, 0xbf, 0x4d), 
                                           Color.FromArgb(0x84, 0xd6, 0x84), Color.FromArgb(0xc1, 0xe1, 0xc1),
                                           Color.FromArgb(0xfd, 0x99, 0x4c), Color.FromArgb(0xfb, 0xbc, 0x89),
                                           Color.FromArgb(0xfd, 0xdb, 0xc1), Color.FromArgb(0xff, 0x54, 0x54),  
                                           Color.FromArgb(0xff, 0x8e, 0x8e), Color.FromArgb(0xff, 0xc5, 0xc5), 
                                           Color.FromArgb(0xff, 0x92, 0xfe), Color.FromArgb(0xff, 0xbd, 0xff),
                                           Color.FromArgb(0xff, 0xdb, 0xff), Color.FromArgb(0xff, 0xfc, 0x77), 
                                           Color.FromArgb(0xfd, 0xfb, 0xbd), Color.FromArgb(0xfe, 0xfc, 0xd9),
                                           Color.FromArgb(0xff, 0x75, 0x75), Color.FromArgb(0xff, 0x75, 0x89), 
                                           Color.FromArgb(0xff, 0x97, 0x97), Color.FromArgb(0xfc, 0xd4, 0x83),
                                           Color.FromArgb(0xff, 0x74, 0xff), Color.FromArgb(0xff, 0x6c, 0xc9), 
                                           Color.FromArgb(0xff, 0xad, 0xff), Color.FromArgb(0xcc, 0xa2, 0xfe),
                                           Color.FromArgb(0xcc, 0xa2, 0xe0), Color.FromArgb(0xe9, 0xb7, 0xff), 
                                           Color.FromArgb(0x6b, 0xfe, 0xff), Color.FromArgb(0x47, 0xc6, 0xff),
                                           Color.FromArgb(0x77, 0xe3, 0xff), Color.FromArgb(0xb2, 0xf1, 0xff), 
                                           Color.FromArgb(0xff, 0xa3, 0x47), Color.FromArgb(0xff, 0x9a, 0x4f),
                                           Color.FromArgb(0xff, 0xb9, 0x72), Color.FromArgb(0xf7, 0xb9, 0x65), 
                                           Color.FromArgb(0xa2, 0x73, 0xfe), Color.FromArgb(0xaa, 0x76, 0xc0),
                                           Color.FromArgb(0x8a, 0x58, 0xe9), Color.FromArgb(0xa9, 0x85, 0xba), 
                                           Color.FromArgb(0x4e, 0xff, 0xfe), Color.FromArgb(0x3d, 0xb0, 0xdf),
                                           Color.FromArgb(0x5f, 0xc6, 0xe0), Color.FromArgb(0x93, 0xdd, 0xee), 
                                           Color.FromArgb(0xe8, 0xb5, 0xff), Color.FromArgb(0xda, 0xa9, 0xe8),
                                           Color.FromArgb(0xff, 0xda, 0x65), Color.FromArgb(0xf9, 0xf7, 0xaf), 
                                           Color.FromArgb(0xf7, 0xe7, 0xb6), Color.FromArgb(0xfe, 0xf4, 0xde), 
                                           Color.FromArgb(0xdb, 0xa2, 0xff), Color.FromArgb(0xc9, 0x9d, 0xda),
                                           Color.FromArgb(0xc9, 0x8a, 0xff), Color.FromArgb(0xe6, 0xbf, 0xff), 
                                           Color.FromArgb(0x92, 0xd9, 0xff), Color.FromArgb(0x66, 0xc3, 0xe8),
                                           Color.FromArgb(0x77, 0xf9, 0xff), Color.FromArgb(0xad, 0xe7, 0xfb), 
                                           Color.FromArgb(0xff, 0xd3, 0x7a), Color.FromArgb(0xf7, 0xbb, 0x72),
                                           Color.FromArgb(0xff, 0xca, 0x9a), Color.FromArgb(0xf5, 0xcf, 0x9d), 
                                           Color.FromArgb(0x9e, 0x77, 0xff), Color.FromArgb(0xa3, 0x8b, 0xc3),
                                           Color.FromArgb(0x9c, 0x73, 0xe9), Color.FromArgb(0xb2, 0x9f, 0xee), 
                                           Color.FromArgb(0xa9, 0xcd, 0xe4), Color.FromArgb(0xb4, 0xb2, 0xdd),
                                           Color.FromArgb(0xd4, 0xa2, 0xe0), Color.FromArgb(0xec, 0xb4, 0xff), 
                                           Color.FromArgb(0xff, 0xe8, 0x7b), Color.FromArgb(0xf5, 0xcf, 0x82),  
                                           Color.FromArgb(0xcf, 0xa2, 0xdd), Color.FromArgb(0xd8, 0xa3, 0xec), 
                                           Color.FromArgb(0xfe, 0xf1, 0xb4), Color.FromArgb(0xf9, 0xf7, 0xaf),
                                           Color.FromArgb(0xe6, 0xbf, 0xff), Color.FromArgb(0xd9, 0xa1, 0xe5), 
                                           Color.FromArgb(0xb7, 0xb6, 0xe5), Color.FromArgb(0xb1, 0xd1, 0xe8),
                                           Color.FromArgb(0xe2, 0xe1, 0xcf), Color.FromArgb(0xd8, 0xd0, 0xc5), 
                                           Color.FromArgb(0xe0, 0x9e, 0x7f), Color.FromArgb(0xda, 0xab, 0xb5),
                                            Color.FromArgb(0x8e, 0xed, 0xe3), Color.FromArgb(0xfd, 0xc1, 0x8c), 
                                            Color.FromArgb(0xc0, 0x81, 0xff), Color.FromArgb(0xd1, 0xcc, 0xb9),
                                            Color.FromArgb(0xc4, 0xb7, 0xdc), Color.FromArgb(0x99, 0xb9, 0xe8) }; 

		private ColorSelectedEventHandler _ColorSelected ;
		public event ColorSelectedEventHandler ColorSelected
		{
			// Add and remove lock on the panel instance so concurrent subscriptions do not lose
			// handlers.
			add	{ lock( this ) { _ColorSelected += value ; } }
			remove	{ lock( this ) { _ColorSelected -= value ; } }
		}

		private EventHandler _OtherSelected ;
		public event EventHandler OtherSelected
		{
			add	{ lock( this ) { _OtherSelected += value ; } }
			remove	{ lock( this ) { _OtherSelected -= value ; } }
		}

		private EventHandler _AutoSelected ;
		public event EventHandler AutoSelected
		{
			add	{ lock( this ) { _AutoSelected += value ; } }
			remove	{ lock( this ) { _AutoSelected -= value ; } }
		}

		private System.ComponentModel.Container components = null;
		
		public ColorSelectorPanel()
		{
			InitializeComponent();

			// Replaces the 120 by 80 size set in InitializeComponent with the computed
			// DefaultSize.
			Size = DefaultSize ;

			// Every button is shifted one pixel right and down from its grid position.
			Size padding = new Size( 1, 1 );
			// Text buttons span a full row of five swatch cells: 5 * 20 = 100 by 20.
			Size textButtonSize = new Size( COLORS_PER_ROW * ColorButtonSize.Width, TextButtonHeight );

			int 
				row = 0,
				col = 0 ;

			// Auto takes the top band at (1, 1); row then becomes 1, and swatch rows are placed
			// relative to the band below it.
			TextButton AutoButton = new TextButton();
			AutoButton.Text = "Auto" ;
			AutoButton.Location = new Point( 0, 0) + padding ;
			AutoButton.Size = textButtonSize ;
			// Every button shares Button_Click, which tells them apart by type and caption.
			AutoButton.Click += new EventHandler(Button_Click);

			Controls.Add( AutoButton );
			row ++ ;

			ColorButton btn ;
			foreach( Color c in Colors )
			{
				btn = new ColorButton();
				btn.Color = c ;

				btn.Left = col * ColorButtonSize.Width + padding.Width ;
				// First swatch, row 1 col 0, lands at (1, 21); the 90th, row 18 col 4, lands at
				// (81, 361).
				btn.Top = (row - 1) * ColorButtonSize.Height + textButtonSize.Height + padding.Height ;
				btn.Click += new EventHandler(Button_Click);
				Controls.Add( btn );

				// col wraps through 0 to 4, and row advances only when col returns to 0, that is
				// after each fifth swatch.
				col = (col + 1) % COLORS_PER_ROW ;
				row += ( col == 0 ) ? 1 : 0 ;
			}

			TextButton OtherButton = new TextButton();
			OtherButton.Text = "Other" ;
			// Other sits below the last full row: with 90 colours, 20 + 90 / 5 * 20 = 380 pixels
			// down, plus one pixel of padding.
			OtherButton.Location = 
				new Point(
				0, 
				textButtonSize.Height + Colors.Length / COLORS_PER_ROW * ColorButtonSize.Height) + padding;
			OtherButton.Size = textButtonSize ;
			OtherButton.Click += new EventHandler(Button_Click);

			Controls.Add( OtherButton );
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}
		
		#region Component Designer generated code
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// ColorSelectorPanel
			// 
			this.Controls.AddRange(new Control[] {});
			this.ForeColor = SystemColors.Highlight ;
			this.Name = "ColorSelectorPanel";
			this.Size = new System.Drawing.Size(120, 80);
			this.ResumeLayout(false);
		}
		#endregion

		/// <summary>
		/// Height is two text buttons plus the swatch rows; 90 colours give 2 * 20 + 18 * 20 = 400
		/// by 100 pixels. The one-pixel padding is not included.
		/// </summary>
		protected override Size DefaultSize
		{
			get 
			{
				return new Size( 
					COLORS_PER_ROW * ColorButtonSize.Width, 
					2 * TextButtonHeight + Colors.Length / COLORS_PER_ROW * ColorButtonSize.Height );
			}
		}

		/// <summary>
		/// The cast assumes the sender is one of the panel's own buttons.
		/// </summary>
		private void Button_Click(object sender, EventArgs ea )
		{
			SelectorButton btn = (SelectorButton) sender ;

			// Only a checked button raises an event; with the default AutoCheck, a radio button is
			// checked before its Click handlers run.
			if( btn.Checked )
			{
				// TextButton and ColorButton are sibling subclasses, so the order of these type
				// tests does not change the outcome.
				if( sender is TextButton )
				{
					TextButton tbtn = (TextButton) sender ;

					// Auto and Other are told apart only by their Text, so these case labels must
					// match the captions set in the constructor.
					switch( tbtn.Text )
					{
						case "Other" :
							if( _OtherSelected != null )	_OtherSelected( this, new EventArgs() );
							break ;

						case "Auto" :
							if( _AutoSelected != null )	_AutoSelected( this, new EventArgs() );
							break ;
					}
				}
				else if( sender is ColorButton )
				{
					ColorButton cbtn = (ColorButton) sender ;
					// Handlers receive the panel as sender, not the button, and the swatch colour
					// in the event args.
					if( _ColorSelected != null )	_ColorSelected( this, new ColorSelectedEventArgs( cbtn.Color ) );
				}
			}
		}
	}


	/// <summary>
	/// Caption button used for Auto and Other: paints its Text over the base hover or checked box.
	/// </summary>
	public class TextButton : SelectorButton 
	{
		private System.ComponentModel.Container components = null;
		
		public TextButton()
		{
			InitializeComponent();
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}
		
		#region Component Designer generated code
		private void InitializeComponent()
		{
			//
			// TextButton
			// 
			this.Name = "TextButton";
			this.Size = new System.Drawing.Size(18, 18);
		}
		#endregion

		protected override void OnPaint ( PaintEventArgs ea )
		{
			base.OnPaint (ea);
			Graphics g = ea.Graphics;

			// Centred both ways in the full client rectangle, so the caption sits in the middle of
			// the 100 by 20 size the panel gives it.
			StringFormat format = new StringFormat();
			format.Alignment = StringAlignment.Center ;
			format.LineAlignment = StringAlignment.Center ;

			g.DrawString( 
				this.Text, this.Font, SystemBrushes.ControlText, 
				new RectangleF( 0, 0, Width, Height ), format );
		}
	}
}
