/*
 * Shows a diagram's annotation links as rows in a list view and lets the user reorder them. Each
 * rebuild walks the diagram's link list in order, giving every row a 1-based number, the
 * annotation label, the text of the first link target, and the diagram object in its Tag.
 * Selecting a row records that object; the move buttons ask the diagram to shift it by one place,
 * rebuild the rows and reselect the same object. The diagram's list-updated event triggers a
 * rebuild. Right-clicks on a row are passed out through ListViewItemRightMouseDown.
 */
using System;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Client.Common {
	/// <summary>
	/// 注脚链接编辑器
	/// </summary>
	public partial class AnnLinkListEditor : UserControl {
		/// <summary>
		///构造函数
		/// </summary>
		public AnnLinkListEditor() {
			InitializeComponent();

			MoveUpButton.ImageList = ImageListContainer.LinkEditorToolbarImageList;
			MoveUpButton.ImageIndex = 2;

			MoveDownButton.ImageList =ImageListContainer.LinkEditorToolbarImageList;
			MoveDownButton.ImageIndex = 3;

			// set tooltip
			ToolbarToolTip.SetToolTip(MoveDownButton, "Move Down");
			ToolbarToolTip.SetToolTip(MoveUpButton, "Move Up");

			// set external events
			this.Enter += new EventHandler(AnnLinkListEditor_Enter);
			this.GotFocus += new EventHandler(AnnLinkListEditor_GotFocus);
		}

        //------------------------------------------------
        Diagram _Diagram = null;  // contained diagram

		/// <summary>
		/// 包含的图表
		/// </summary>
		public Diagram ContainedDiagram {
			set {
			
				// Unhooking first stops the old diagram from refreshing this control; removal
				// works with a new delegate because delegates to the same method and target
				// compare equal.
				if (_Diagram != null)  // dettach event for current diagram first
					DetachDiagramEvents();

				// The remembered object belonged to the old list, so it is dropped.
				_CurrentObject = null;
				_Diagram = value;

				if (_Diagram != null)
					AttachDiagramEvents();  // attach event for new diagram

				// Runs even for a null diagram, so the rows are emptied.
				RefreshAnnLinkListView();
			}
		}

		/// <summary>
		///  注脚链接列表的左边坐标 
		/// </summary>
		public int AnnLinkListViewLeft {
			get { return AnnLinkListView.Left; }
		}

		/// <summary>
		///  注脚链接列表的上边坐标 
		/// </summary>
		public int AnnLinkListViewTop {
			get { return AnnLinkListView.Top; }
		}

		// attach/dettach event to list
		private void AttachDiagramEvents() {
			_Diagram.AnnLinkListUpdated += new EventHandler(Diagram_AnnLinkListUpdated);
		}
		private void DetachDiagramEvents() {
			_Diagram.AnnLinkListUpdated -= new EventHandler(Diagram_AnnLinkListUpdated);
		}

		/// <summary>
		/// 刷新注脚链接列表
		/// </summary>
        private void RefreshAnnLinkListView() {
            AnnLinkListView.Items.Clear();
            if (_Diagram == null)
                return;

			DiagramObjectCollection linkObjs = _Diagram.AnnLinkList;

            // Counter for the ID column; the first object shows as "1".
            int i = 0;  // ann link list 
			string label="";
			string link="";
			foreach (DiagramObject linkObj in linkObjs) {
				++i;
                // Reset for each object so a row without annotation or link does not keep the
                // previous row's text.
                label = "";
                link = "";
				if (linkObj.Annotation != null)
					label = linkObj.Annotation.Label;

				// Only the first target's text is shown, even when there are more.
				if (linkObj.HasLinks(true)) {
					Target target = linkObj.GetEditingLink().Targets[0];
                    link = target.Text;
				}

				string[] annLinkListViewItemStrings = { i.ToString(), label, link };
				ListViewItem annLinkListViewItem = new ListViewItem(annLinkListViewItemStrings);

				// The Tag links the row back to its object for the selection handler and
				// AnnLinkListViewSelect.
				annLinkListViewItem.Tag = linkObj;

				AnnLinkListView.Items.Add(annLinkListViewItem);
			}
		}

        //--------------------------------------------
        // ref to current diagram object
        DiagramObject _CurrentObject = null;

        // list view selection changed
        private void AnnLinkListView_SelectedIndexChanged(object sender, EventArgs e) {
            // MultiSelect is off, so at most one row is selected.
            if (AnnLinkListView.SelectedItems.Count > 0)
                _CurrentObject = (DiagramObject)AnnLinkListView.SelectedItems[0].Tag;
            else
                _CurrentObject = null;
        }

        //------------------------------------------------
		// 下移按钮单击事件
		private void MoveDownButton_Click(object sender, EventArgs e) {
			MoveObjectDown();
		}
		// 上移按扭单击事件
		private void MoveUpButton_Click(object sender, EventArgs e) {
			MoveObjectUp();
		}

		/// <summary>
		/// 下移注脚
		/// </summary>
		public void MoveObjectDown() {
			if (_CurrentObject != null) {
				// Relies on _CurrentObject being set only by selecting a row, so a selected index
				// exists.
				int currentIndex = AnnLinkListView.SelectedIndices[0];
				// The last row cannot move down: with 3 rows, index 2 is skipped.
				if (currentIndex < AnnLinkListView.Items.Count - 1) {
					// The rebuild drops the selected row and the selection handler can reset
					// _CurrentObject, so the object is kept here and restored for reselection.
					DiagramObject movedObject = _CurrentObject;
					MoveObject(currentIndex, 1);
					RefreshAnnLinkListView();
					_CurrentObject = movedObject;
					AnnLinkListViewSelect();
				}
			}
			// Focus returns to the list even when nothing moved, so a button click does not keep
			// focus.
			AnnLinkListView.Focus();
		}

		/// <summary>
		///  上移注脚
		/// </summary>
		public void MoveObjectUp() {
			if (_CurrentObject != null) {
				int currentIndex = AnnLinkListView.SelectedIndices[0];

				// The first row cannot move up.
				if (currentIndex > 0) {

					DiagramObject movedObject = _CurrentObject;
					MoveObject(currentIndex, -1);

					RefreshAnnLinkListView();
					_CurrentObject = movedObject;
					AnnLinkListViewSelect();
				}
			}
			AnnLinkListView.Focus();
		}

        // move list item
        private void MoveObject(int index, int delta) {
            // Hands the row index and a delta of -1 (up) or +1 (down) to the diagram.
            _Diagram.MoveObject(index, delta);
        }

        //设置注脚链接列表当前选择的项目
		private void AnnLinkListViewSelect() {
			if (_CurrentObject == null)
				return;

			foreach (ListViewItem item in AnnLinkListView.Items) {
				// Finds the row whose Tag is the saved object; other tags give null through the as
				// cast.
				if (item.Tag as DiagramObject == _CurrentObject) {
					item.Selected = true;
					break;
				}
			}

			AnnLinkListView.Focus();
		}

        //--------------------------------------------
        // external events
        /// <summary>
        /// list view item right mouse down event
        /// used to send right mouse click to main diagram editor ( for edit any object )
        /// </summary>
        public event MouseEventHandler ListViewItemRightMouseDown;

        /// <summary>
        /// 处理注脚列表上的鼠标事件
        /// </summary>
        /// <param name="e"></param>
        private void AnnLinkListView_MouseDown(object sender, MouseEventArgs e) {
            if (e.Button != MouseButtons.Right)
                return;

            // Raised only when the pointer is over a row, with list-view coordinates and the list
            // view as sender.
            if (AnnLinkListView.GetItemAt(e.X, e.Y) != null) {
                if (ListViewItemRightMouseDown != null)
                    ListViewItemRightMouseDown(sender,e);
            }
        }

        // event handler for _Diagram's "AnnLinkListUpdated" event
        private void Diagram_AnnLinkListUpdated(object sender, EventArgs e) {
            // Keeps the rows in step whenever the diagram reports a change to its link list.
            RefreshAnnLinkListView();
        }

        /// <summary>
        /// Writes a debug trace only; no state changes.
        /// </summary>
        private void AnnLinkListEditor_Enter(object sender, EventArgs e) {
            System.Diagnostics.Debug.WriteLine("footnote enter");
        }

        private void AnnLinkListEditor_GotFocus(object sender, EventArgs e) {
            System.Diagnostics.Debug.WriteLine("footnote enter");
        }
    }
}
