using System;
using System.Collections;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Container;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraTreeList {
	/// <summary>
	/// Hands the in-place editor's value, focus, validation and error notifications to the
	/// tree list.
	/// </summary>
	public class TreeListContainerHelper : EditorContainerHelper {
		public TreeListContainerHelper(TreeList treeList) : base(treeList) {}
		TreeList TreeList { get { return (TreeList)Owner; } }
		protected override void OnActiveEditor_ValueChanged(object sender, EventArgs e) {
			TreeList.OnActiveEditor_ValueChanged(sender, e);
		}
		protected override void OnActiveEditor_GotFocus(object sender, EventArgs e) {
			TreeList.OnActiveEditor_GotFocus(sender, e);
		}
		protected override void OnActiveEditor_LostFocus(object sender, EventArgs e) {
			TreeList.OnActiveEditor_LostFocus(sender, e);
		}
		protected override void RaiseValidatingEditor(BaseContainerValidateEditorEventArgs e) {
			TreeList.RaiseValidatingEditor(e);
		}
		protected override void RaiseInvalidValueException(InvalidValueExceptionEventArgs e) {
			TreeList.RaiseInvalidValueException(e);
		}
	}
	/// <summary>
	/// The navigators attached to the tree list, told to update their buttons when focus or
	/// editing changes.
	/// </summary>
	internal class TreeListNavigationHelper {
		ArrayList owners = new ArrayList();
		public void AddNavigator(INavigatorOwner owner) {
			if(owners.Contains(owner)) return;
			owners.Add(owner);
			owner.UpdateButtons();
		}
		public void RemoveNavigator(INavigatorOwner owner) {
			owners.Remove(owner);
		}
		public void UpdateButtons() {
			foreach(INavigatorOwner owner in owners) owner.UpdateButtons();
		}
	}
}
