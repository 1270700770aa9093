// Stand-in for DevExpress.XtraBars.PopupControlContainer (a panel shown as a popup at a screen
// point), written from the client's colour selector popup (003 NonFocusingPopupControlContainer),
// not from DevExpress's code. The popup is a borderless Windows Forms window that does not take
// the focus; a click outside it, or Escape, closes it.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraBars {
	public class PopupControlContainer : Panel, IMessageFilter {
		class PopupForm : Form {
			public PopupForm() {
				FormBorderStyle = FormBorderStyle.None;
				ShowInTaskbar = false;
				StartPosition = FormStartPosition.Manual;
				TopMost = true;
			}
			protected override bool ShowWithoutActivation { get { return true; } }
		}

		PopupForm form;
		Control oldParent;

		public PopupControlContainer() {
			BorderStyle = BorderStyle.FixedSingle;
			Visible = false;
		}
		public bool IsPopupOpen { get { return form != null && form.Visible; } }

		/// <summary>
		/// Shows the panel, at its own size, with its top-left corner at the screen point.
		/// </summary>
		public void ShowPopup(Point screenPoint) {
			if(IsPopupOpen) HidePopup();
			if(form == null) form = new PopupForm();
			oldParent = Parent;
			form.ClientSize = Size;
			form.Location = screenPoint;
			form.Controls.Add(this);
			Location = Point.Empty;
			Visible = true;
			form.Show();
			Application.AddMessageFilter(this);
		}
		public void HidePopup() {
			if(!IsPopupOpen) return;
			Application.RemoveMessageFilter(this);
			form.Hide();
			Visible = false;
			form.Controls.Remove(this);
			if(oldParent != null && !oldParent.IsDisposed) oldParent.Controls.Add(this);
		}

		const int WM_KEYDOWN = 0x100, WM_LBUTTONDOWN = 0x201, WM_RBUTTONDOWN = 0x204, WM_MBUTTONDOWN = 0x207,
			WM_NCLBUTTONDOWN = 0xA1;
		/// <summary>
		/// A button pressed in another window, or Escape, closes the popup.
		/// </summary>
		public bool PreFilterMessage(ref Message m) {
			if(!IsPopupOpen) return false;
			switch(m.Msg) {
				case WM_LBUTTONDOWN:
				case WM_RBUTTONDOWN:
				case WM_MBUTTONDOWN:
				case WM_NCLBUTTONDOWN:
					Control target = Control.FromHandle(m.HWnd);
					if(target == null || target.FindForm() != form) HidePopup();
					break;
				case WM_KEYDOWN:
					if((Keys)(int)m.WParam == Keys.Escape) {
						HidePopup();
						return true;
					}
					break;
			}
			return false;
		}
		protected override void Dispose(bool disposing) {
			if(disposing) {
				HidePopup();
				if(form != null) form.Dispose();
				form = null;
			}
			base.Dispose(disposing);
		}
	}
}
