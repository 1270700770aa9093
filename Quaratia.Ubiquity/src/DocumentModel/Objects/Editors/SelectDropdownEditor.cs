/*
 * Shows a fixed-size dialog where a list of options, passed in with its document, is edited
 * through a SelectObjectCheckList and an "Allow multiple" checkbox. The constructor hands the
 * document and the list to the check list, and the caller reads the results back through Options
 * and Multiple. OK closes the form with DialogResult.OK and raises AcceptChanges. Cancel closes it
 * with DialogResult.Cancel and raises nothing.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel.Views;

namespace Quaratia.Ubiquity.DocumentModel.Objects.Editors
{
    /// <summary>
    /// A dropdown editor used to select option display members
    /// </summary>
    public class SelectDropdownEditor : System.Windows.Forms.Form
    {
        private bool _Multiple = false;
        // Private variables
        //
        private PersistableDocument _Document = null;

        // Controls
        //
        private System.Windows.Forms.Button DoneButton;
        private System.Windows.Forms.CheckBox MultipleCheckBox;
        private SelectObjectCheckList SelectObjectCheckList;
        private System.Windows.Forms.Button cancelButton;
        private System.ComponentModel.Container components = null;

        public SelectDropdownEditor(PersistableDocument doc, ArrayList options, bool multiple)
        {
            _Document = doc;

            InitializeComponent();

            // This check runs after InitializeComponent, so a null list throws only once the
            // controls exist. The document itself is not checked and may be null.
            if (options == null)
                throw new InvalidOperationException("A document object must be specified.");

            _Multiple = multiple;
            // Setting Checked raises CheckedChanged when the value differs, and that handler
            // writes the same value back into _Multiple.
            MultipleCheckBox.Checked = _Multiple;

            this.SelectObjectCheckList.Document = _Document;
            this.SelectObjectCheckList.SelectObjectArrayList = options;
        }

        /// <summary>
        /// Set whether to show the 'allow multiple' option
        /// </summary>
        public bool ShowMultiple {
            // Write-only. Hiding the checkbox keeps Multiple at the constructor's value, since the
            // user can no longer toggle it.
            set { this.MultipleCheckBox.Visible = value; }
        }

        /// <summary>
        /// Read from the check list each time it is called, rather than from the constructor
        /// argument.
        /// </summary>
        public ArrayList Options { get { return this.SelectObjectCheckList.SelectObjectArrayList; } }
        public bool Multiple { get { return _Multiple; } }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing && ( components != null ) )
                components.Dispose();
            base.Dispose( disposing );
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.DoneButton = new System.Windows.Forms.Button();
            this.MultipleCheckBox = new System.Windows.Forms.CheckBox();
            this.SelectObjectCheckList = new SelectObjectCheckList();
            this.cancelButton = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // DoneButton
            // 
            this.DoneButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.DoneButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.DoneButton.Location = new System.Drawing.Point(128, 192);
            this.DoneButton.Name = "DoneButton";
            this.DoneButton.Size = new System.Drawing.Size(80, 23);
            this.DoneButton.TabIndex = 5;
            this.DoneButton.Text = "OK";
            this.DoneButton.Click += new System.EventHandler(this.DoneButton_Click);
            // 
            // MultipleCheckBox
            // 
            this.MultipleCheckBox.Location = new System.Drawing.Point(8, 192);
            this.MultipleCheckBox.Name = "MultipleCheckBox";
            this.MultipleCheckBox.Size = new System.Drawing.Size(96, 24);
            this.MultipleCheckBox.TabIndex = 12;
            this.MultipleCheckBox.Text = "Allow multiple";
            this.MultipleCheckBox.CheckedChanged += new System.EventHandler(this.MultipleCheckBox_CheckedChanged);
            // 
            // SelectObjectCheckList
            // 
            this.SelectObjectCheckList.Document = null;
            this.SelectObjectCheckList.Location = new System.Drawing.Point(8, 0);
            this.SelectObjectCheckList.Name = "SelectObjectCheckList";
            this.SelectObjectCheckList.SelectObjectArrayList = null;
            this.SelectObjectCheckList.ShowAdd = true;
            this.SelectObjectCheckList.ShowRemove = true;
            this.SelectObjectCheckList.Size = new System.Drawing.Size(296, 184);
            this.SelectObjectCheckList.TabIndex = 14;
            // 
            // cancelButton
            // 
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cancelButton.Location = new System.Drawing.Point(216, 192);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(80, 23);
            this.cancelButton.TabIndex = 15;
            this.cancelButton.Text = "Cancel";
            // 
            // SelectDropdownEditor
            // 
            this.AcceptButton = this.DoneButton;
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(306, 224);
            this.Controls.Add(this.MultipleCheckBox);
            this.Controls.Add(this.cancelButton);
            this.Controls.Add(this.SelectObjectCheckList);
            this.Controls.Add(this.DoneButton);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SelectDropdownEditor";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Edit Options";
            this.ResumeLayout(false);

        }
        #endregion

        #region Event Framework

        public event System.EventHandler AcceptChanges;
        /// <summary>
        /// Reached only from the OK button's click. With no subscribers it does nothing.
        /// </summary>
        private void OnAcceptChanges(EventArgs e) { if (AcceptChanges != null) AcceptChanges(this, e); }

        #endregion
        #region Handlers
        /// <summary>
        /// Handles check change for allow multiple selection option
        /// </summary>
        private void MultipleCheckBox_CheckedChanged(object sender, System.EventArgs e)
        {
            // Runs on every toggle, so Multiple holds the last checkbox state even after the
            // dialog is cancelled.
            _Multiple = MultipleCheckBox.Checked;
        }

        /// <summary>
        /// Handles clicking the DONE button.
        /// </summary>
        private void DoneButton_Click(object sender, System.EventArgs e)
        {
            OnAcceptChanges(e);
        }

        #endregion
    }
}
