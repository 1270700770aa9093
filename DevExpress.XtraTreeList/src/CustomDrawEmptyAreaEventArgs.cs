/*
 * Custom-draw event data for the tree list's empty area, adding the rectangle behind the columns
 * to the base drawing context of cache, bounds and style.
 */
using System.Drawing;
using DevExpress.Utils.Drawing;
using DevExpress.Utils.Controls;
using System.Windows.Forms;
using DevExpress.Utils.Registrator;
using DevExpress.Utils;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {
	#region CustomDrawEmptyAreaEventArgs
	public class CustomDrawEmptyAreaEventArgs : CustomDrawEventArgs {
		Rectangle behindColumn;
		public CustomDrawEmptyAreaEventArgs(GraphicsCache cache, Rectangle r, ViewStyle st, Rectangle bc) : base(cache, r, st) {
			this.behindColumn = bc;
		}
		public Rectangle BehindColumn { get { return behindColumn; } }
	} 
	#endregion
}
