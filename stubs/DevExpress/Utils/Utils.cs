// Stand-in for small parts of the DevExpress.Utils library (error texts, tooltips, theme painter,
// bar colours, the hide exception), written from the calls in the tree list (001) and the client
// (003), not from DevExpress's code.
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.Utils {
	/// <summary>
	/// Thrown to stop the current action after a validation message has been handled.
	/// </summary>
	public class HideException : Exception {
		public HideException() : base("") { }
	}

	/// <summary>
	/// Error texts by key (a column, or null for the whole row).
	/// </summary>
	public class ErrorInfo {
		static readonly object nullKey = new object();
		Hashtable errors = new Hashtable();
		public event EventHandler Changed;
		public string this[object key] {
			get { return (string)errors[key == null ? nullKey : key]; }
			set {
				if(value == null || value.Length == 0) errors.Remove(key == null ? nullKey : key);
				else errors[key == null ? nullKey : key] = value;
				OnChanged();
			}
		}
		public bool HasErrors { get { return errors.Count > 0; } }
		public void ClearErrors() {
			if(errors.Count == 0) return;
			errors.Clear();
			OnChanged();
		}
		void OnChanged() {
			if(Changed != null) Changed(this, EventArgs.Empty);
		}
	}

	public interface IToolTipControlClient {
		bool ShowToolTips { get; }
		ToolTipControlInfo GetObjectInfo(Point point);
	}

	public class ToolTipControlInfo {
		object obj;
		string text;
		public ToolTipControlInfo(object obj, string text) {
			this.obj = obj;
			this.text = text;
		}
		public object Object { get { return obj; } }
		public string Text { get { return text; } }
	}

	/// <summary>
	/// Shows, over each client control, the tip text its IToolTipControlClient gives for the
	/// point under the mouse.
	/// </summary>
	public class ToolTipController : IDisposable {
		ToolTip toolTip = new ToolTip();
		Hashtable lastTexts = new Hashtable();
		static ToolTipController defaultController;
		public static ToolTipController DefaultController {
			get {
				if(defaultController == null) defaultController = new ToolTipController();
				return defaultController;
			}
		}
		public void AddClientControl(Control control) {
			if(control == null) return;
			control.MouseMove += new MouseEventHandler(OnClientMouseMove);
			control.MouseLeave += new EventHandler(OnClientMouseLeave);
		}
		public void RemoveClientControl(Control control) {
			if(control == null) return;
			control.MouseMove -= new MouseEventHandler(OnClientMouseMove);
			control.MouseLeave -= new EventHandler(OnClientMouseLeave);
			toolTip.SetToolTip(control, null);
			lastTexts.Remove(control);
		}
		void OnClientMouseMove(object sender, MouseEventArgs e) {
			Control control = (Control)sender;
			IToolTipControlClient client = control as IToolTipControlClient;
			string text = null;
			if(client != null && client.ShowToolTips) {
				ToolTipControlInfo info = client.GetObjectInfo(new Point(e.X, e.Y));
				if(info != null) text = info.Text;
			}
			if((string)lastTexts[control] == text) return;
			lastTexts[control] = text;
			toolTip.SetToolTip(control, text);
		}
		void OnClientMouseLeave(object sender, EventArgs e) {
			lastTexts.Remove(sender);
			toolTip.SetToolTip((Control)sender, null);
		}
		public void Dispose() {
			toolTip.Dispose();
		}
	}

	/// <summary>
	/// The Windows XP theme painter. Mono draws no XP themes, so there is no theme state to drop
	/// when the system theme changes.
	/// </summary>
	public class WXPaint {
		static WXPaint painter = new WXPaint();
		public static WXPaint Painter { get { return painter; } }
		public void ThemeChanged() { }
	}

	/// <summary>
	/// Colours of flat bar items, blended from the system highlight and window colours.
	/// </summary>
	public class ColorUtils {
		static Color Blend(Color a, Color b, int percentOfA) {
			return Color.FromArgb(
				(a.R * percentOfA + b.R * (100 - percentOfA)) / 100,
				(a.G * percentOfA + b.G * (100 - percentOfA)) / 100,
				(a.B * percentOfA + b.B * (100 - percentOfA)) / 100);
		}
		public static Color FlatBarItemHighLightBackColor {
			get { return Blend(SystemColors.Highlight, SystemColors.Window, 30); }
		}
		public static Color FlatBarItemDownedColor {
			get { return Blend(SystemColors.Highlight, SystemColors.Window, 50); }
		}
	}
}
