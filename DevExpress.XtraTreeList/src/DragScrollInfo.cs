/*
 * Holds the state of a drag over the tree list: a timer switched on and off by Go and Stop, the
 * mouse point, target row, insert-before flag, image index and last drop effect. Reset stops the
 * timer and restores every field except scrollLock to its starting value. The file also defines
 * small holders for a column with its width, and for a node's expanded flag with its data.
 */
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraTreeList.ViewInfo;
using DevExpress.XtraTreeList.Columns;
using DevExpress.Utils;
namespace DevExpress.XtraTreeList {
	internal class DragScrollInfo {
		internal bool scrollLock, insertBefore;
		bool customDragDrop;
		internal System.Timers.Timer timer;
		internal Point mouse;
		internal RowInfo RowInfo;
		internal int imageIndex;
		DragDropEffects lastEffect;
		internal DragScrollInfo() {
			scrollLock = false;
			insertBefore = false;
			customDragDrop = false;
			RowInfo = null;
			timer = new System.Timers.Timer();
			mouse = Point.Empty;
			lastEffect = DragDropEffects.None;
			imageIndex = -1;
		}
		internal void Go() {
			if(timer.Enabled) return;
			timer.Enabled = true;
		}
		internal void Stop() {       
			if(!timer.Enabled) return;
			timer.Enabled = false;
		}
		internal void Reset() {
			Stop();
			RowInfo = null;
			insertBefore = false;
			imageIndex = -1;
			customDragDrop = false;
			mouse = Point.Empty;
			lastEffect = DragDropEffects.None;
		}
		internal bool CustomDragDrop { get { return customDragDrop; } }
		internal DragDropEffects LastEffect { 
			get { return lastEffect; } 
			set { if(!CustomDragDrop) lastEffect = value; }
		}
		/// <summary>
		/// Latches on the first effect that differs from LastEffect, after which LastEffect ignores
		/// writes until Reset. Example: with LastEffect at Move, a call with Copy sets the flag, so
		/// a later write of None leaves Move.
		/// </summary>
		internal void CheckCustomDragDrop(DragDropEffects effect) {
			if(CustomDragDrop) return;
			customDragDrop = (LastEffect != effect);
		}
	}
	internal class ColumnWidthInfo {
		internal TreeListColumn Column;
		internal int Width;
		internal ColumnWidthInfo(TreeListColumn col) {
			Column = col;
			// The width is read once here and is not refreshed if the column is resized later.
			Width = col.VisibleWidth;
		}
		internal ColumnWidthInfo() {
			Column = null;
			Width = 0;
		}
	}
	class NodeData {
		internal bool expanded;
		internal object data;
		internal NodeData(bool expanded, object data) {
			this.expanded = expanded;
			this.data = data;
		}
	}
}
