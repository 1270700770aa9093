/*
 * Renders a radio-button diagram object as a GDI+ glyph or as an HTML DIV holding an INPUT, and
 * edits its Selected state through one WinForms RadioButton shared by all instances. Reading
 * SelectionBoxControl copies the object's state into that control and into a static flag, and
 * clicks on the control then toggle it. SaveEditorChanges applies a SelectionButtonEdit through
 * the diagram editor when the control disagrees with Selected.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.DocumentModel.Saving;
using System.Text;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
	/// <summary>
	/// DiagramObject in the form of a RadioButton
	/// </summary>
	public class RadioButton : SelectionButton
	{
		/// <summary>
		/// Last checked state seen by the click handler; it lets a click on an already checked
		/// button clear it, which an auto-checking WinForms radio button would otherwise not do.
		/// </summary>
		static bool _RADIO_BUTTON_CHECKED = false;
		static System.Windows.Forms.RadioButton _RADIO_BUTTON;

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="doc">the containing document</param>
		public RadioButton(PersistableDocument doc) 
			: base(doc)
		{
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="doc">the containing document</param>
		/// <param name="id">the id to associate with this diagram object</param>
		public RadioButton(PersistableDocument doc, Guid id)
			: base(doc, id)
		{
		}

        #region Rendering
        public override void Render(DiagramRenderingContext ctx)
        {
            if (ctx.Type == DiagramRenderType.Graphics)
                Render((Graphics)ctx.Context);
            else if (ctx.Type == DiagramRenderType.Html)
                Render((HtmlRenderingContext)ctx.Context);

            base.Render(ctx);
        }

        private void Render(HtmlRenderingContext hrc)
        {
            // {4} puts the label before the input for far alignment and {5} after it for near
            // alignment, and other alignments give no label; {0} is both the DIV id and the
            // input's group name.
            string radioTemplate = "\r\n<DIV id={0} style=\"{1}; {2}\">\r\n{4}<INPUT type=radio value=radio name=\"{0}\" {3} style=\"vertical-align:middle\">{5}\r\n</DIV>\r\n";

            object[] args = new object[]
                {
                    hrc.CurrentScriptObjectId,
                    GetBaseStyles(hrc.Parent),
                    GetFontStyles(),
                    (this.Selected ? "checked" : ""),
                    this.HorizontalAlignment == StringAlignment.Far ? TextAsHtml : "",
                    this.HorizontalAlignment == StringAlignment.Near ? TextAsHtml : ""
                };
            hrc.Html.AppendFormat(string.Format(radioTemplate, args));

        }

		public override void RenderMove(DiagramRenderingContext ctx)
		{
			if(ctx.Type == DiagramRenderType.Graphics)
				RenderMove((Graphics)ctx.Context);
		}

		void Render(Graphics gfx)
		{
			Render(gfx, Rectangle);
		}

		void RenderMove(Graphics gfx)
		{
			Render(gfx, MovedRectangle);
		}

		void Render(Graphics gfx, RectangleF rect)
		{
			DualRectangle controlRect = DrawingFunctions.TransformRectangle(CoordinateSpace.Device, CoordinateSpace.World, GetSelectionBoxRectangle(gfx), gfx);
			Rectangle glyphRect = controlRect;

			gfx.FillRectangle(FillBrush, rect);

			GraphicsState oldState = gfx.Save();
			gfx.PageUnit = GraphicsUnit.Pixel;
			gfx.ResetTransform();

			ControlPaint.DrawRadioButton(gfx, glyphRect, Selected ? ButtonState.Checked : ButtonState.Normal);

			gfx.Restore(oldState);

		}
		#endregion

		#region Overrides
        public override Control SelectionBoxControl
        {
            get
            {
                // The getter loads this object's state into the shared control, so it must be read
                // before editing starts for the click toggle and SaveEditorChanges to compare
                // against this object.
                _RADIO_BUTTON_CHECKED = Selected;
                _RADIO_BUTTON.Checked = Selected;
                return _RADIO_BUTTON;
            }
        }

		public override string TypeName
		{
			get
			{
				return "Quaratia:DiagramObject:RadioButton";
			}
		}
        #endregion

		#region Static Methods
		/// <summary>
		/// Trace: with the flag true, a click leaves the control checked, the handler unchecks it
		/// and the flag becomes false; the next click checks it and the flag becomes true.
		/// </summary>
		public static void RADIO_BUTTON_Click(object sender, System.EventArgs e)
		{
			if(_RADIO_BUTTON_CHECKED)
				_RADIO_BUTTON.Checked = false;

			_RADIO_BUTTON_CHECKED = _RADIO_BUTTON.Checked;
		}
		#endregion

		#region SaveEditorChanges

		public override void SaveEditorChanges()
		{
			base.SaveEditorChanges ();

			if(this.Selected != _RADIO_BUTTON.Checked)
			{
				SelectionButtonEdit sbe = new SelectionButtonEdit(this, _RADIO_BUTTON.Checked);
				this.DiagramEditor.ApplyEdit(sbe);
			}
		}

		#endregion

		#region Static Construction

		static RadioButton()
		{
			_RADIO_BUTTON = new System.Windows.Forms.RadioButton();
			_RADIO_BUTTON.Click += new System.EventHandler(RADIO_BUTTON_Click);
		}

		#endregion


	}
}
