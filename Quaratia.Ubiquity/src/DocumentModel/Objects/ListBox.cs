/*
 * Draws a list-box diagram object with GDI+ or as an HTML SELECT element, chosen by the rendering
 * context's type, and always passes the context on to the base class afterwards. The GDI+ path
 * fills the area and then switches to device pixels for a sunken 3D border and an imitation
 * vertical scrollbar. It restores the transform and stacks the options as one-line rows from the
 * top. Move feedback reuses the same drawing at MovedRectangle without calling the base.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.Saving;
using System.Collections;
using System.Net;
using System.Text;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
	/// <summary>
	/// DiagramObject taking the form of a ListBox control
	/// </summary>
	public class ListBox : ListObject
	{
		/// <summary>
		/// Shared by every instance: a 50 percent hatch of the system scrollbar colour over white,
		/// used to paint the scrollbar track.
		/// </summary>
		static Brush _ScrollbarBrush = new System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.Percent50, SystemColors.ScrollBar, Color.White);

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="doc">the document containing this diagram object</param>
		public ListBox(PersistableDocument doc) 
			: base(doc)
		{
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="doc">the document containing this diagram object</param>
		/// <param name="id">the id to associate with this diagram object</param>
		public ListBox(PersistableDocument doc, Guid id)
			: base(doc, id)
		{
		}

		/// <summary>
		/// Returns true unconditionally; it does not consult the Multiple property that the HTML
		/// output uses.
		/// </summary>
		public override bool AllowMultiple
		{
			get
			{
				return true;
			}
		}

		#region Rendering

		public override void Render(DiagramRenderingContext ctx)
		{
			if(ctx.Type == DiagramRenderType.Graphics)
				Render((Graphics)ctx.Context);
			else if(ctx.Type == DiagramRenderType.Html)
				Render((HtmlRenderingContext)ctx.Context);

			base.Render(ctx);
		}

		void Render(HtmlRenderingContext hrc)
		{
			// Placeholders: {0} is the script object id, {1} the base styles, {2} the multiple
			// attribute or nothing, {3} the font styles; the list height is fixed at two rows.
			string selectTemplate = "\r\n<SELECT id={0} size=2 {2} style=\"{1}; {3}\">";

			object[] args = new object[]
				{
					hrc.CurrentScriptObjectId,
					GetBaseStyles(hrc.Parent),
					(this.Multiple ? "multiple" : ""),
					GetFontStyles(),
				};
			// The text has already been formatted once, so any brace in the styles is read again
			// as a format item by AppendFormat and can throw.
			hrc.Html.AppendFormat(string.Format(selectTemplate, args));
			foreach (SelectObject item in Options)
			{
				// Option text is HTML-encoded and the formatted result is appended as is.
				hrc.Html.Append(string.Format("\r\n<OPTION {1}>{0}</OPTION>", WebUtility.HtmlEncode(item.TextValue), item.Selected ? "selected" : ""));
			}
			hrc.Html.Append("\r\n</SELECT>\r\n");

		}

		/// <summary>
		/// Only GDI+ contexts get move feedback, and the base is not called, so only the list box
		/// body is drawn at the moved position.
		/// </summary>
		public override void RenderMove(DiagramRenderingContext ctx)
		{
			if(ctx.Type == DiagramRenderType.Graphics)
				RenderMove((Graphics)ctx.Context);
		}

		void Render(Graphics gfx)
		{
			Render(gfx, this.Rectangle);
		}

		void RenderMove(Graphics gfx)
		{
			Render(gfx, this.MovedRectangle);
		}

		void Render(Graphics gfx, RectangleF rect)
		{
			Brush textBrush = new SolidBrush(this.ForeColor);

			gfx.FillRectangle(Brushes.White, rect);

			DualRectangle deviceRect = DrawingFunctions.TransformRectangle(CoordinateSpace.Device, CoordinateSpace.World, rect, gfx);

			// Grown by one pixel on the right and bottom so the 3D border reaches just past the
			// filled device rectangle.
			Rectangle borderRect = deviceRect;
			borderRect.Width++;
			borderRect.Height++;

			// Border and scrollbar are drawn in raw device pixels so they keep system sizes at any
			// zoom; this state is restored before the text rows, which are laid out in page
			// coordinates.
			GraphicsState oldState = gfx.Save();
			gfx.PageUnit = GraphicsUnit.Pixel;
			gfx.ResetTransform();

			// This fill runs after ResetTransform, so it uses the device-pixel rectangle.
			gfx.FillRectangle(this.FillBrush, deviceRect);

			ControlPaint.DrawBorder3D(gfx, borderRect, Border3DStyle.Sunken);

			// draw scrollbar
			DualSize deviceBorder3DSize = SystemInformation.Border3DSize;
			int scrollbarWidth = SystemInformation.VerticalScrollBarWidth;
			// The track sits inside the right border: with a border at X 10 and width 101, a
			// 2-pixel 3D border and a 17-pixel scrollbar, X is 10+101-2-17 = 92, and its height
			// loses 2 pixels at the top and bottom.
			DualRectangle scrollbarRect = new DualRectangle(
				borderRect.X+borderRect.Width-deviceBorder3DSize.Width-scrollbarWidth,
				borderRect.Y+deviceBorder3DSize.Height,
				scrollbarWidth, 
				borderRect.Height-2*deviceBorder3DSize.Height
				);

			gfx.FillRectangle(ListBox._ScrollbarBrush, scrollbarRect);

			DualRectangle upButtonRect = new DualRectangle(scrollbarRect.X, scrollbarRect.Y, scrollbarRect.Width, scrollbarRect.Width);
			ControlPaint.DrawScrollButton(gfx, upButtonRect, ScrollButton.Up, ButtonState.Normal);

			DualRectangle downButtonRect = new DualRectangle(scrollbarRect.X, scrollbarRect.Bottom-scrollbarRect.Width, scrollbarRect.Width, scrollbarRect.Width);
			ControlPaint.DrawScrollButton(gfx, downButtonRect, ScrollButton.Down, ButtonState.Normal);


			gfx.Restore(oldState);

			StringFormat format = new StringFormat();
			format.Trimming = StringTrimming.Character;
			

			DualSize charHeight = DrawingFunctions.MeasureString(gfx, "a", Font, 1);

			// The border and scrollbar sizes are converted back from device pixels so the rows can
			// be placed inside rect in page coordinates.
			DualSize pageBorder3DSize = DrawingFunctions.TransformSize(CoordinateSpace.World, CoordinateSpace.Device, 
				SystemInformation.Border3DSize, gfx
				);
			
			DualRectangle pageScrollbarRect = DrawingFunctions.TransformRectangle(CoordinateSpace.World, CoordinateSpace.Device,
				scrollbarRect, gfx);

			// Each row starts inside the top-left border and stops short of the scrollbar; its
			// height is the measured height of one character.
			RectangleF rowRect = new RectangleF(
				rect.X + pageBorder3DSize.Width,
				rect.Y + pageBorder3DSize.Height,
				rect.Width - 2f*pageBorder3DSize.Width - pageScrollbarRect.Width,
				charHeight.Height
				);


			IEnumerator iter = Options.GetEnumerator();
			// The space check comes before MoveNext, so rows stop once the next one would pass the
			// bottom edge and options that don't fit are not drawn; an empty list draws no rows.
			while(rowRect.Bottom <= rect.Bottom && iter.MoveNext())
			{
				SelectObject so = (SelectObject) iter.Current;

				if(so.Selected)
				{
					Brush selectColor = SystemBrushes.Highlight;
					Brush textColor = SystemBrushes.HighlightText;

					gfx.FillRectangle(selectColor, rowRect);
					DrawingFunctions.DrawString(gfx, so.TextValue, this.Font, textColor, rowRect, null);

				}
				else
					DrawingFunctions.DrawString(gfx, so.TextValue, this.Font, textBrush, rowRect, null);

				rowRect.Y += charHeight.Height;
			}

			textBrush.Dispose();

		}

		#endregion

		#region Overrides

		public override string TypeName
		{
			get
			{
				return "Quaratia:DiagramObject:ListBox";
			}
		}

		#endregion
	}
}
