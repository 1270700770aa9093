using System;
using System.Drawing;
using System.Drawing.Printing;
using System.ComponentModel;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Component.Dialogs
{
	/// <summary>
	/// Shows a diagram on a page and prints it. The diagram is drawn at its own size, or made
	/// smaller to fit within the margins. The preview draws a Letter page with one-inch margins
	/// itself, as a print preview through the printing system needs an installed printer.
	/// </summary>
	public class PrintDiagramDialog : System.Windows.Forms.Form
	{
		private Diagram _Diagram;
		/// <summary>
		/// In hundredths of an inch, the unit of a printed page.
		/// </summary>
		private static readonly Rectangle _PreviewPageBounds = new Rectangle(0, 0, 850, 1100);
		private static readonly Rectangle _PreviewMarginBounds = new Rectangle(100, 100, 650, 900);
		private System.Drawing.Printing.PrintDocument DiagramPrintDocument;
		private System.Windows.Forms.PictureBox DiagramPreview;
		private System.Windows.Forms.Panel ButtonPanel;
		private System.Windows.Forms.Button ButtonOK;
		private System.Windows.Forms.Button ButtonCancel;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public PrintDiagramDialog()
		{
			//
			// Required for Windows Form Designer support
			//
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
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.DiagramPrintDocument = new System.Drawing.Printing.PrintDocument();
			this.DiagramPreview = new System.Windows.Forms.PictureBox();
			this.ButtonPanel = new System.Windows.Forms.Panel();
			this.ButtonOK = new System.Windows.Forms.Button();
			this.ButtonCancel = new System.Windows.Forms.Button();
			this.ButtonPanel.SuspendLayout();
			this.SuspendLayout();
			// 
			// DiagramPrintDocument
			// 
			this.DiagramPrintDocument.DocumentName = "Diagram";
			this.DiagramPrintDocument.PrintPage += new System.Drawing.Printing.PrintPageEventHandler(this.DiagramPrintDocument_PrintPage);
			// 
			// DiagramPreview
			// 
			this.DiagramPreview.BackColor = System.Drawing.SystemColors.AppWorkspace;
			this.DiagramPreview.Dock = System.Windows.Forms.DockStyle.Fill;
			this.DiagramPreview.Name = "DiagramPreview";
			this.DiagramPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
			this.DiagramPreview.TabIndex = 0;
			this.DiagramPreview.TabStop = false;
			// 
			// ButtonPanel
			// 
			this.ButtonPanel.Controls.AddRange(new System.Windows.Forms.Control[] {
																					  this.ButtonOK,
																					  this.ButtonCancel});
			this.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.ButtonPanel.Name = "ButtonPanel";
			this.ButtonPanel.Size = new System.Drawing.Size(432, 40);
			this.ButtonPanel.TabIndex = 1;
			// 
			// ButtonOK
			// 
			this.ButtonOK.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
			this.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.ButtonOK.Location = new System.Drawing.Point(268, 8);
			this.ButtonOK.Name = "ButtonOK";
			this.ButtonOK.TabIndex = 0;
			this.ButtonOK.Text = "Print";
			this.ButtonOK.Click += new System.EventHandler(this.ButtonOK_Click);
			// 
			// ButtonCancel
			// 
			this.ButtonCancel.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
			this.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.ButtonCancel.Location = new System.Drawing.Point(348, 8);
			this.ButtonCancel.Name = "ButtonCancel";
			this.ButtonCancel.TabIndex = 1;
			this.ButtonCancel.Text = "Cancel";
			// 
			// PrintDiagramDialog
			// 
			this.AcceptButton = this.ButtonOK;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.CancelButton = this.ButtonCancel;
			this.ClientSize = new System.Drawing.Size(432, 520);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.DiagramPreview,
																		  this.ButtonPanel});
			this.MinimizeBox = false;
			this.Name = "PrintDiagramDialog";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Print";
			this.ButtonPanel.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// The diagram to print; setting it draws the preview page.
		/// </summary>
		public Diagram Diagram
		{
			get
			{
				return _Diagram;
			}
			set
			{
				_Diagram = value;

				// At 100 dots an inch a pixel is a hundredth of an inch, as on the printed page.
				Bitmap page = new Bitmap(_PreviewPageBounds.Width, _PreviewPageBounds.Height);
				page.SetResolution(100, 100);
				using(Graphics gfx = Graphics.FromImage(page))
				{
					gfx.PageUnit = GraphicsUnit.Pixel;
					gfx.Clear(Color.White);
					DrawPage(gfx, _PreviewMarginBounds);
				}
				DiagramPreview.Image = page;
			}
		}

		private void DiagramPrintDocument_PrintPage(object sender, PrintPageEventArgs e)
		{
			DrawPage(e.Graphics, e.MarginBounds);
			e.HasMorePages = false;
		}

		/// <summary>
		/// The page as the canvas shows it, template included, from its top left corner. Page
		/// units are hundredths of an inch, so the image's own size there follows from its
		/// resolution; a larger one is scaled down, keeping its proportions.
		/// </summary>
		private void DrawPage(Graphics gfx, Rectangle margins)
		{
			Image diagramImage = _Diagram.RenderBitmap(false, true);
			float width = diagramImage.Width * 100f / diagramImage.HorizontalResolution;
			float height = diagramImage.Height * 100f / diagramImage.VerticalResolution;
			float scale = System.Math.Min(1f, System.Math.Min(margins.Width / width, margins.Height / height));
			gfx.DrawImage(diagramImage, margins.Left, margins.Top, width * scale, height * scale);
			diagramImage.Dispose();
		}

		private void ButtonOK_Click(object sender, System.EventArgs e)
		{
			try
			{
				DiagramPrintDocument.Print();
			}
			catch(InvalidPrinterException ex)
			{
				MessageBox.Show(ex.Message, "Print");
			}
		}
	}
}
