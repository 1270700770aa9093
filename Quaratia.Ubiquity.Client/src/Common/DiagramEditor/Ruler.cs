/*
 * Ruler controls for a diagram editor: the base Ruler keeps the scale settings, the last canvas
 * scroll position and an ordered list of marker divisions, and HRuler and VRuler paint those
 * divisions as ticks along x and y. The owner calls SetCanvasPosition as the canvas scrolls. Each
 * derived override shifts the already painted pixels with ScrollWindow or repaints everything,
 * then stores the position. OnPaint sets the page unit, offsets by StartPosition and by the stored
 * position converted through DrawingFunctions, converts the clip bounds the same way, and
 * DrawMarkers draws one pass of ticks per division.
 */
using System;

using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Collections;

using Quaratia.Win32Wrapper;
using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity.Client.Common.DiagramEditor
{
	public class Ruler : Control
	{
		#region Fields
		float _Magnification;
		GraphicsUnit _Units;
		float _DividingInterval;
		float _StartPosition;
		SizeF _TextOffset;
		PointF _LastCanvasPosition;
		/// <summary>
		/// Holds MarkerDivision objects in insertion order, so DrawMarkers draws divisions in the
		/// order they were added.
		/// </summary>
		ArrayList _Markers = new ArrayList ();
		#endregion

		#region Constructors
		public Ruler ()
		{
			SetDefaults ();
		}
		#endregion

		#region Methods
		void SetDefaults ()
		{
			Magnification = 1f;
			Units = GraphicsUnit.Inch;
			DividingInterval = 1f;
			StartPosition = 0f;
			TextOffset = new SizeF (0.02f, 0f);
			Font = new Font ("Arial", 8f);
		}

		public virtual void MouseOver (PointF point)
		{
		}

		public virtual void SetCanvasPosition (PointF point)
		{
			LastCanvasPosition = point;
		}
		#endregion

		#region Properties
		public float Magnification
		{
			get { return _Magnification; }
			set { _Magnification = value; }
		}

		public GraphicsUnit Units
		{
			get { return _Units; }
			set { _Units = value; }
		}

		public float DividingInterval
		{
			get { return _DividingInterval; }
			set { _DividingInterval = value; }
		}

		public float StartPosition
		{
			get { return _StartPosition; }
			set { _StartPosition = value; }
		}

		public SizeF TextOffset
		{
			get { return _TextOffset; }
			set { _TextOffset = value; }
		}

		protected PointF LastCanvasPosition
		{
			get { return _LastCanvasPosition; }
			set { _LastCanvasPosition = value; }
		}
		#endregion

		#region Division class
		/// <summary>
		/// One tick level: NumberOfIntervals ticks per DividingInterval, Height as a fraction of
		/// the ruler's thickness, and an optional label format where an empty string means no
		/// labels.
		/// </summary>
		public class MarkerDivision
		{
			#region Fields
			int _NumberOfIntervals;
			float _Height;
			string _DisplayFormat = "";
			#endregion

			#region Constructors
			public MarkerDivision (int numberOfIntervals, float height)
			{
				_NumberOfIntervals = numberOfIntervals;
				_Height = height;
			}

			public MarkerDivision (int numberOfIntervals, float height, string displayFormat) : this (numberOfIntervals, height)
			{
				_DisplayFormat = displayFormat;
			}
			#endregion

			#region Properties
			public int NumberOfIntervals
			{
				get { return _NumberOfIntervals; }
			}

			public float Height
			{
				get { return _Height; }
			}

			public string DisplayFormat
			{
				get { return _DisplayFormat; }
			}
			#endregion

			#region Overrides
			/// <summary>
			/// Equality ignores DisplayFormat, so two divisions that differ only in their label
			/// format compare equal.
			/// </summary>
			public override bool Equals (object o)
			{
				if (o is MarkerDivision)
				{
					MarkerDivision md = (MarkerDivision) o;
					return (md.Height == Height && md.NumberOfIntervals == NumberOfIntervals);
				}
				else
					return false;
			}

			public override int GetHashCode ()
			{
				return NumberOfIntervals.GetHashCode () ^ Height.GetHashCode ();
			}
			#endregion
		}

		public MarkerDivision [] Markers
		{
			// Returns a new array on each call, so changing it leaves the ruler's list untouched.
			get { return (MarkerDivision []) _Markers.ToArray (typeof (MarkerDivision)); }
		}
		#endregion

		#region Marker Methods
		public void AddMarker (int numberIntervals, float height)
		{
			_Markers.Add (new MarkerDivision (numberIntervals, height));
		}

		public void AddMarker (int numberIntervals, float height, string displayFormat)
		{
			_Markers.Add (new MarkerDivision (numberIntervals, height, displayFormat));
		}

		/// <summary>
		/// Removes only the first division with a matching count; if there is no match, nothing
		/// changes.
		/// </summary>
		public void RemoveMarker (int numberOfIntervals)
		{
			for (int j=0; j<_Markers.Count; j++)
			{
				MarkerDivision md = (MarkerDivision) (_Markers [j]);
				if (md.NumberOfIntervals == numberOfIntervals)
				{
					_Markers.RemoveAt(j);
					break;
				}
			}
		}
		#endregion
	}

	public class HRuler : Ruler
	{
		/// <summary>
		/// A pen width of 0 makes GDI+ draw a one-pixel line whatever the page unit or transform.
		/// The pen is static, so every HRuler shares it.
		/// </summary>
		static Pen _LINE_PEN = new Pen (Brushes.Black, 0);


		public HRuler ()
		{
			// Double buffering, with all painting done in WM_PAINT, keeps the frequent repaints
			// during scrolling from flickering.
			SetStyle (ControlStyles.AllPaintingInWmPaint, true);
			SetStyle (ControlStyles.DoubleBuffer, true);
			SetStyle (ControlStyles.UserPaint, true);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			Rectangle cr = e.ClipRectangle;
			Graphics gfx = e.Graphics;

			gfx.Clear (BackColor);
			gfx.DrawLine (_LINE_PEN, cr.Left, Bottom - 1, cr.Right, Bottom - 1);

			gfx.PageUnit = Units;
			gfx.TranslateTransform (-StartPosition, 0f);

			PointF [] pts = { LastCanvasPosition };
			// The stored scroll position is converted under the page unit and StartPosition offset
			// already set, then used as a second translation.
			pts [0] = DrawingFunctions.TransformPoint (CoordinateSpace.World, CoordinateSpace.Device, pts [0], gfx);
			gfx.TranslateTransform (-pts [0].X, 0f);

			// The clip edges are converted the same way, so DrawMarkers gets the visible range in
			// the units its tick positions use.
			PointF [] rectPts = { new PointF (cr.Left, Top), new PointF (cr.Right, Bottom) };
			DrawingFunctions.TransformPoints (CoordinateSpace.World, CoordinateSpace.Device, rectPts, gfx);

			DrawMarkers (gfx, rectPts [0], rectPts [1]);
			base.OnPaint(e);
		}

		private void DrawMarkers (Graphics gfx, PointF upperLeft, PointF lowerRight)
		{
			foreach (MarkerDivision md in Markers)
			{
				// With DividingInterval 1 and 4 intervals, interval is 0.25. Bounds from 1.1 to
				// 2.0 give first 4 and last 8, so ticks fall at 1.0, 1.25 … 2.0. The cast
				// truncates, so the first tick can sit just before the visible edge.
				float interval = DividingInterval/md.NumberOfIntervals;
				int first = (int) (upperLeft.X / interval);
				int last = (int) (lowerRight.X / interval);

				// With Height 0.5, the tick runs from the bottom edge halfway up the ruler.
				float upper = lowerRight.Y - md.Height * (lowerRight.Y - upperLeft.Y);

				for (int j=first; j<=last; j++)
				{
					float x = j * interval;
					gfx.DrawLine (_LINE_PEN, x, upper, x, lowerRight.Y);
					if (md.DisplayFormat.Length > 0)
						DrawingFunctions.DrawString (gfx, x.ToString (md.DisplayFormat), Font, Brushes.Black, new RectangleF (x + TextOffset.Width, TextOffset.Height, 0f, 0f), null);
				}
			}
		}

		public override void SetCanvasPosition(PointF point)
		{
			// This scroll up/left/right/down does the scrolling more smoothly
			int delta = (int) (point.X - LastCanvasPosition.X);

			// When the move is at least the ruler's width, no old pixels can be reused and the
			// whole control is repainted.
			if (System.Math.Abs(delta) >= Width) 
				Invalidate();
			else	
			{
				RECT rc;

				if (delta > 0)
				{
					rc.left = delta;
					rc.right = Width;
					rc.top = 0;
					rc.bottom = Height;
					Invalidate(new Rectangle(0, 0, delta, Height));
					// Update paints the invalidated strip at once, before ScrollWindow moves
					// pixels. LastCanvasPosition still holds the old position at this point,
					// because the base call comes last.
					Update();
				}
				else
				{
					rc.left = 0;
					rc.right = Width - delta;
					rc.top = 0;
					rc.bottom = Height;
					Invalidate(new Rectangle(Width - delta, 0, delta, Height));
					Update();
				}

				User32.ScrollWindow(Handle, -delta, 0, ref rc, ref rc);
			}
			// The position is stored only after scrolling, so the next call's delta is measured
			// from this point.
			base.SetCanvasPosition (point);
		}

	}

	public class VRuler : Ruler
	{
		static Pen _LINE_PEN = new Pen (Brushes.Black, 0);

		public VRuler ()
		{
			SetStyle (ControlStyles.AllPaintingInWmPaint, true);
			SetStyle (ControlStyles.DoubleBuffer, true);
			SetStyle (ControlStyles.UserPaint, true);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			Rectangle cr = e.ClipRectangle;
			Graphics gfx = e.Graphics;

			gfx.Clear (BackColor);
			gfx.DrawLine(_LINE_PEN, Right - 1, cr.Top, Right - 1, cr.Bottom);

			gfx.PageUnit = Units;
			gfx.TranslateTransform (0f, -StartPosition);

			PointF [] pts = { LastCanvasPosition };
			pts [0] = DrawingFunctions.TransformPoint (CoordinateSpace.World, CoordinateSpace.Device, pts [0], gfx);
			gfx.TranslateTransform (0f, -pts [0].Y);

			PointF [] rectPts = { new PointF (Left, cr.Top), new PointF (Right, cr.Bottom) };
			DrawingFunctions.TransformPoints (CoordinateSpace.World, CoordinateSpace.Device, rectPts, gfx);

			DrawMarkers (gfx, rectPts [0], rectPts [1]);
			base.OnPaint(e);
		}

		private void DrawMarkers (Graphics gfx, PointF upperLeft, PointF lowerRight)
		{
			foreach (MarkerDivision md in Markers)
			{
				float interval = DividingInterval/md.NumberOfIntervals;
				int first = (int) (upperLeft.Y / interval);
				int last = (int) (lowerRight.Y / interval);

				// Ticks grow leftward from the right edge by the division's Height fraction of the
				// ruler's width.
				float left = lowerRight.X - md.Height * (lowerRight.X - upperLeft.X);

				for (int j=first; j<=last; j++)
				{
					float y = j * interval;
					gfx.DrawLine(_LINE_PEN, left, y, lowerRight.X, y);
					if (md.DisplayFormat.Length > 0)
					{
						string ss = y.ToString(md.DisplayFormat);
						SizeF textSize = DrawingFunctions.MeasureString (gfx, ss, Font, 0);

						// The translate and rotate steps are applied only for this label.
						// Restoring the saved state keeps them from building up over the following
						// ticks.
						GraphicsState gs = gfx.Save ();

						// Rotating by -90 makes the text run bottom to top. Starting it one text
						// width below y places its end at the tick.
						gfx.TranslateTransform (0f, y + textSize.Width);
						gfx.RotateTransform (-90);
						DrawingFunctions.DrawString(gfx, ss, Font, Brushes.Black, new RectangleF (0f, 0f, 0f, 0f), null);

						gfx.Restore (gs);
					}
				}
			}
		}

		public override void SetCanvasPosition(PointF point)
		{
			int delta = (int) (point.Y - LastCanvasPosition.Y);

			// As in HRuler, a move at least the ruler's height triggers a full repaint instead of
			// a pixel scroll.
			if (System.Math.Abs(delta) >= Height) 
				Invalidate();
			else	
			{
				RECT rc;

				if (delta > 0)
				{
					rc.top = delta;
					rc.bottom = Bottom;
					rc.left = 0;
					rc.right = Right;
					Invalidate(new Rectangle(0, 0, Width, delta));
					Update();
				}
				else
				{
					rc.top = 0;
					rc.bottom = Height - delta;
					rc.left = 0;
					rc.right = Right;
					Invalidate(new Rectangle(0, Height - delta, Width, delta));
					Update();
				}

				User32.ScrollWindow(Handle, 0, -delta, ref rc, ref rc);
			}
			base.SetCanvasPosition (point);
		}
	}
}
