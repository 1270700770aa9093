/*
 * Shows the targets of one Link as rows in a two-column list and lets the user add, edit, remove
 * and reorder them, through the toolbar buttons or the public methods. The list selection drives
 * _CurrentTarget through SelectedIndexChanged. Each change to the link rebuilds the rows from
 * Link.Targets and then reselects the current target by its Tag. Adding and editing open a modal
 * TargetEditor on the target. Right-clicks are passed out through two events, split by whether a
 * row was under the pointer.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
namespace Quaratia.Ubiquity.Client.Common
{
    public partial class LinkEditor : System.Windows.Forms.UserControl
    {
        #region Constructors/Destructor
        public LinkEditor()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            // Each button takes a fixed index into the shared toolbar image list, so that list
            // must keep its images in the order Add, Edit, Up, Down, Remove for the icons to
            // match.
            AddTargetButton.ImageList = ImageListContainer.LinkEditorToolbarImageList;
            AddTargetButton.ImageIndex =0;
            EditTargetButton.ImageList = ImageListContainer.LinkEditorToolbarImageList;
            EditTargetButton.ImageIndex = 1;
            MoveUpButton.ImageList = ImageListContainer.LinkEditorToolbarImageList;
            MoveUpButton.ImageIndex = 2;
            MoveDownButton.ImageList = ImageListContainer.LinkEditorToolbarImageList;
            MoveDownButton.ImageIndex = 3;
            RemoveTargetButton.ImageList =ImageListContainer.LinkEditorToolbarImageList;
            RemoveTargetButton.ImageIndex = 4;

            ToolbarToolTip.SetToolTip(AddTargetButton, "Add Target");
            ToolbarToolTip.SetToolTip(EditTargetButton, "Edit Target");
            ToolbarToolTip.SetToolTip(MoveDownButton, "Move Down");
            ToolbarToolTip.SetToolTip(MoveUpButton, "Move Up");
            ToolbarToolTip.SetToolTip(RemoveTargetButton, "Remove");
            
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Properties
        public Quaratia.Ubiquity.DocumentModel.Link CurrentLink
        {
            get{return _CurrentLink;}
            // Setting a link clears the current target and rebuilds the rows. If the link has no
            // targets, one is added at once, which opens the modal TargetEditor, so assigning an
            // empty link blocks until that dialog closes.
            set
            {
				_CurrentLink = value;
				_CurrentTarget = null;
				RefreshTargetListView();

				if (_CurrentLink != null && _CurrentLink.Targets.Length == 0)
					AddTarget();
            }
        }
		/// <summary>
		/// Position of the list inside this control; at the designer layout these are 0 and 24,
		/// just below the 24-pixel toolbar panel.
		/// </summary>
		public int TargetListViewLeft
		{
			get{return TargetListView.Left;}
		}
		public int TargetListViewTop
		{
			get{return TargetListView.Top;}
        }
        #endregion

        #region Event handlers
        #region AddTarget
        private void AddTargetButton_Click(object sender, System.EventArgs e)
        {
            AddTarget();
        }

        public void AddTarget()
        {
            if (_CurrentLink != null)
            {
                // The target is added to the link before the dialog opens, and nothing below
                // removes it, so it stays on the link however the dialog is closed.
                _CurrentTarget = _CurrentLink.AddTarget();

                TargetEditor te = new TargetEditor();
                te.CurrentTarget = _CurrentTarget;
                te.ShowDialog();
                
                // Rebuilding creates new rows and drops the selection, so TargetListViewSelect
                // reselects the new target by its Tag.
                RefreshTargetListView();
                TargetListViewSelect();
            }

            TargetListView.Focus();
        }
        #endregion

        #region EditTarget
        private void EditTargetButton_Click(object sender, System.EventArgs e)
        {
            EditTarget();
        }

        public void EditTarget()
        {
            if (_CurrentTarget == null)
                return;

            TargetEditor te = new TargetEditor();
            te.CurrentTarget = _CurrentTarget;
            te.ShowDialog();

			RefreshTargetListView();
            TargetListViewSelect();

            TargetListView.Focus();
        }

        #endregion

        #region RemoveTarget
        private void RemoveTargetButton_Click(object sender, System.EventArgs e)
        {
            RemoveTarget();
        }

        public void RemoveTarget()
        {
            if (_CurrentTarget == null)
                return;

				// A link must keep at least one target; when only one is left, the user is told to
				// remove the whole link instead.
				if (_CurrentLink.Targets.Length == 1)
					MessageBox.Show("There must be at least one target per link.\nTo remove the link entirely, right-click on the linked\nobject and select Remove Link.");
				else
				{
                _CurrentLink.RemoveTarget(_CurrentTarget);
                RefreshTargetListView();
                _CurrentTarget = null;

                TargetListView.Focus();
            }
        }
        #endregion

        #region RefreshTargetListView
        public void RefreshTargetListView()
		{
			// Clearing first means a null link leaves an empty list rather than stale rows.
			TargetListView.Items.Clear();

			if (_CurrentLink == null)
				return;


			foreach(Quaratia.Ubiquity.DocumentModel.Target t in _CurrentLink.Targets)
			{

				// Each row shows Text and HyperlinkDisplay and keeps the Target in Tag. Rows
				// follow the order of Targets, so a row index equals the target's index in the
				// link.
				string [] itemText ={t.Text, t.HyperlinkDisplay};
				System.Windows.Forms.ListViewItem item = new ListViewItem(itemText);

				item.Tag = t;
				TargetListView.Items.Add(item);
			}
		}
        #endregion

        #region TargetListViewSelect
        public void TargetListViewSelect()
		{
			if (_CurrentTarget == null )
				return;

			// Selects the first row whose Tag equals the current target; if none matches, nothing
			// is selected.
			foreach (System.Windows.Forms.ListViewItem l in TargetListView.Items)
				if ((l.Tag as Quaratia.Ubiquity.DocumentModel.Target) == _CurrentTarget)
				{
					l.Selected = true;
					break;
				}

			TargetListView.Focus();
		}
        #endregion

        #region Target ListView events
        private void TargetListView_SelectedIndexChanged(object sender, System.EventArgs e)
        {
				// MultiSelect is off, so at most one row is selected. With none selected, the
				// target becomes null and Edit, Remove and Move do nothing.
				if (TargetListView.SelectedItems.Count >0)
					_CurrentTarget = TargetListView.SelectedItems[0].Tag as Quaratia.Ubiquity.DocumentModel.Target;
				else
					_CurrentTarget = null;
        }

        private void MoveUpButton_Click(object sender, System.EventArgs e)
        {
            MoveTargetUp();
        }

        public void MoveTargetUp()
        {
            if (_CurrentTarget != null)
            {
                // Example: with the third row selected, itemIndex is 2 and MoveTarget(2, -1) is
                // called, and after the rebuild the same target is reselected wherever it now
                // sits. Row 0 is left in place.
                int itemIndex = this.TargetListView.SelectedIndices[0];
                if (itemIndex > 0)
                {
                    _CurrentLink.MoveTarget(itemIndex, -1);
                    RefreshTargetListView();
                    TargetListViewSelect();
                }
            }

            TargetListView.Focus();
        }

        private void MoveDownButton_Click(object sender, System.EventArgs e)
        {
            MoveTargetDown();
        }

        public void MoveTargetDown()
        {
			if (_CurrentTarget != null)
			{
				int itemIndex = this.TargetListView.SelectedIndices[0];
				// With four rows, indices run 0 to 3, so only rows 0 to 2 can move down.
				if (itemIndex < TargetListView.Items.Count - 1)
				{
					_CurrentLink.MoveTarget(itemIndex, 1);
					RefreshTargetListView();
					TargetListViewSelect();
				}
			}

            TargetListView.Focus();
        }

        /// <summary>
        /// Only right-clicks are handled. A click over a row raises ListViewItemRightMouseDown, and
        /// a click over empty list area raises ListViewRightMouseDown, each with the list view as
        /// sender and the original mouse args.
        /// </summary>
        private void TargetListView_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			// handle right-click
			if (e.Button == MouseButtons.Right)
			{
				// right-click on item
				if (this.TargetListView.GetItemAt(e.X, e.Y) != null)
				{
					if (ListViewItemRightMouseDown != null)
						ListViewItemRightMouseDown(sender, e);
				}
				// right-click on listview
				else
				{
					if (ListViewRightMouseDown != null)
						ListViewRightMouseDown(sender, e);
				}
			}
        }
        #endregion
        #endregion
    }
}
