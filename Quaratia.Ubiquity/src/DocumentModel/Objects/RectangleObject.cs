using System;
using System.Drawing;
using System.Drawing.Text;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
	/// <summary>
	/// A DiagramObject in the form of a rectangle
	/// </summary>
	public class RectangleObject : RectangularDiagramObject
	{
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="doc">The document containing this diagram object</param>
		public RectangleObject(PersistableDocument doc) 
			: base(doc)
		{
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="doc">The document containing this diagram object</param>
		/// <param name="id">the id to associate with this diagram object</param>
		public RectangleObject(PersistableDocument doc, Guid id)
			: base(doc, id)
		{
		}

		/// <summary>
		/// Overridden
		/// </summary>
		public override string TypeName
		{
			get
			{
				return "Quaratia:DiagramObject:Rectangle";
			}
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

        void Render(HtmlRenderingContext hrc)
        {
            hrc.Html.AppendFormat(string.Format(
                "\r\n<DIV id={0} style=\"{1};\">\r\n</DIV>\r\n",
                hrc.CurrentScriptObjectId, 
                GetBaseStyles(hrc.Parent)));
        }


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

		/// <summary>
		/// Editor and move previews both only fill; any border is left to the base class.
		/// </summary>
		void Render(Graphics gfx, RectangleF rect)
		{
			gfx.FillRectangle(FillBrush, rect);
		}
		#endregion

		#region overrides
		/// <summary>
		/// Overridden
		/// </summary>
		public override TextEditCapabilities TextEditCapabilities
		{
			// Rectangles expose only fill and border settings, with no text or font options.
			get
			{
				return
					TextEditCapabilities.FillColor |
					TextEditCapabilities.BorderColor |
					TextEditCapabilities.BorderWidth;
			}
		}
		#endregion
	}
}
