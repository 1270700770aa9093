using System;
using System.Drawing;
using System.Windows.Forms;

namespace Quaratia.Ubiquity.Client.Common
{
    /// <summary>
    /// Header to display at the top of each workspace.
    /// </summary>
    public class WorkspaceHeader : System.Windows.Forms.Panel
    {
        const float _TEXT_SIZE_FACTOR = 0.6F;
        const int _INDENT_TEXT = 10;

        /// <summary>
        /// Creates a new instance of <see cref="WorkspaceHeader"/>.
        /// </summary>
        public WorkspaceHeader()
        {
            this.ForeColor = System.Drawing.SystemColors.ControlLightLight;

            _LabelPanel = new Panel();

            _LabelPanel.Top = 3;
            _LabelPanel.Left = 0;
            // Provisional size from the header's current size; SetTextFontAndSize sets it again
            // with a 7-pixel margin.
            _LabelPanel.Width = this.Width;
            _LabelPanel.Height = this.Height - 6;
            _LabelPanel.BackColor = System.Drawing.SystemColors.ControlDark;
            _LabelPanel.BorderStyle = BorderStyle.FixedSingle;

            _TextLabel = new System.Windows.Forms.Label();
            _TextLabel.ForeColor = System.Drawing.SystemColors.ControlLightLight;
            _TextLabel.TextAlign = System.Drawing.ContentAlignment.TopLeft;

            _TextLabel.Left = 5;
            _TextLabel.Top = 1;
            _TextLabel.Height = _LabelPanel.Height;
            _TextLabel.Width = _LabelPanel.Width - 40;

            _CloseButton = new Button();
            _CloseButton.BackColor = System.Drawing.SystemColors.Window;
            _CloseButton.ForeColor = System.Drawing.SystemColors.ControlText;
            _CloseButton.FlatStyle = FlatStyle.Flat;
            _CloseButton.Text = "Done";
            _CloseButton.Click += new EventHandler(CloseButton_Click);
            // Hidden until ShowCloseButton is set to true.
            _CloseButton.Visible = false;

            // Runs the same layout as a resize, so the header is sized correctly before any resize
            // happens.
            SetTextFontAndSize();
            _LabelPanel.Controls.Add(_CloseButton);
            _LabelPanel.Controls.Add(_TextLabel);
            this.Controls.Add(_LabelPanel);
        }

        private Label _TextLabel;
        private Button _CloseButton;
        private Panel _LabelPanel;


        #region Events
        /// <summary>
        ///  Occurs when the close button has been clicked.
        /// </summary>
        public event System.EventHandler CloseButtonClicked;

        /// <summary>
        /// Raises the <see cref="CloseButtonClicked"/> event.
        /// </summary>
        /// <param name="e">A <see cref="EventArgs"/> that contains the event data.</param>
        protected virtual void OnCloseButtonClicked(EventArgs e)
        {
            // No handlers attached means nothing is raised.
            if (this.CloseButtonClicked != null)
            {
                this.CloseButtonClicked(this, e);
            }
        }
        #endregion
        /// <summary>
        /// Sets the workspace header size and text size.
        /// </summary>
        private void SetTextFontAndSize()
        {
            // use a graphics context to measure how large the font should be, to fit
            Graphics g = this.CreateGraphics();
                                    
            _LabelPanel.Width = this.Width;
            _LabelPanel.Height = this.Height - 7;

            _TextLabel.Height = _LabelPanel.Height;
            _TextLabel.Width = _LabelPanel.Width - 50;

            // Font size is a share of the panel height in pixels; at height 20 this gives 12 px,
            // converted to points below.
            float size = _LabelPanel.Height * _TEXT_SIZE_FACTOR;

            // Pixels to points: 12 px at 96 DPI gives 12 / 96 * 72 = 9 pt. DpiX is used for a
            // vertical size, so the two are taken as equal.
            _TextLabel.Font = new Font("Arial", size / g.DpiX * 72.0f, FontStyle.Bold);

            int YSize = _LabelPanel.Height;
            int XSize = 50;

            _CloseButton.Font = new Font("Arial", size * 0.8f / g.DpiX * 72.0f, FontStyle.Bold);

            _CloseButton.Size = new Size(XSize, YSize);
            // Right-aligned inside the panel, with a one-pixel overlap at the top and right so the
            // flat border meets the panel's own border.
            _CloseButton.Location = new Point(_LabelPanel.Width - 1 - XSize, -1);

        }

        /// <summary>
        /// Event handler when component is resized.
        /// </summary>
        /// <remarks>
        /// When the component is resized, we need to update the font 
        /// so that it occupies the same share of the height.
        /// </remarks>
        protected override void OnSizeChanged(System.EventArgs ea)
        {

            // Recomputes panel, label, font and button layout from the new size; the values set in
            // the constructor are overwritten here.
            SetTextFontAndSize();
            base.OnSizeChanged(ea);
        }

        /// <summary>
        /// Event handler when close button is clicked.
        /// </summary>
        private void CloseButton_Click(object sender, System.EventArgs e)
        {
            this.OnCloseButtonClicked(e);
        }

        /// <summary>
        /// Gets or sets the caption of the header.
        /// </summary>
        public string Caption
        {
            get
            {
                return (_TextLabel.Text);
            }
            set
            {
                _TextLabel.Text = value;
            }
        }

        /// <summary>
        /// Gets or sets whether the close button is shown.
        /// </summary>
        public bool ShowCloseButton
        {
            get
            {
                return _CloseButton.Visible;
            }
            set
            {
                _CloseButton.Visible = value;
            }
        }
    }
}
