// Stand-in for DevExpress.LookAndFeel (a control's look-and-feel settings and the painters that
// go with them), written from the calls in the tree list (001) and the client (003), not from
// DevExpress's code.
using System;
using DevExpress.Utils.Drawing;

namespace DevExpress.LookAndFeel {
	public enum LookAndFeelStyle { Flat, UltraFlat, Style3D }
	public enum ActiveLookAndFeelStyle { Flat, UltraFlat, Style3D, WindowsXP }

	/// <summary>
	/// The painters of one look and feel.
	/// </summary>
	public class BaseLookAndFeelPainters {
		HeaderObjectPainter header = new HeaderObjectPainter();
		BorderPainter border;
		ObjectPainter button = new FlatButtonObjectPainter();
		ObjectPainter openCloseButton = new OpenCloseButtonObjectPainter();
		public BaseLookAndFeelPainters(BorderPainter border) { this.border = border; }
		public HeaderObjectPainter Header { get { return header; } }
		public BorderPainter Border { get { return border; } }
		public ObjectPainter Button { get { return button; } }
		public ObjectPainter OpenCloseButton { get { return openCloseButton; } }
	}

	/// <summary>
	/// A control's own look and feel, or the default one while UseDefaultLookAndFeel is set.
	/// StyleChanged is raised on every change.
	/// </summary>
	public class UserLookAndFeel {
		static UserLookAndFeel defaultLookAndFeel = new UserLookAndFeel();
		static BaseLookAndFeelPainters flatPainters = new BaseLookAndFeelPainters(new BorderPainter());
		static BaseLookAndFeelPainters style3DPainters = new BaseLookAndFeelPainters(new Border3DPainter());
		bool useDefaultLookAndFeel = true, useWindowsXPTheme = false;
		LookAndFeelStyle style = LookAndFeelStyle.Flat;

		public static UserLookAndFeel Default { get { return defaultLookAndFeel; } }
		public event EventHandler StyleChanged;

		public bool UseDefaultLookAndFeel {
			get { return useDefaultLookAndFeel; }
			set { if(useDefaultLookAndFeel != value) { useDefaultLookAndFeel = value; OnStyleChanged(); } }
		}
		public bool UseWindowsXPTheme {
			get { return useWindowsXPTheme; }
			set { if(useWindowsXPTheme != value) { useWindowsXPTheme = value; OnStyleChanged(); } }
		}
		public LookAndFeelStyle Style {
			get { return style; }
			set { if(style != value) { style = value; OnStyleChanged(); } }
		}
		/// <summary>
		/// The style in force: the default look and feel's while UseDefaultLookAndFeel is set.
		/// </summary>
		public ActiveLookAndFeelStyle ActiveStyle {
			get {
				UserLookAndFeel lf = useDefaultLookAndFeel && this != defaultLookAndFeel ? defaultLookAndFeel : this;
				if(lf.useWindowsXPTheme && System.Windows.Forms.Application.RenderWithVisualStyles)
					return ActiveLookAndFeelStyle.WindowsXP;
				return (ActiveLookAndFeelStyle)lf.style;
			}
		}
		public BaseLookAndFeelPainters Painter {
			get { return ActiveStyle == ActiveLookAndFeelStyle.Style3D ? style3DPainters : flatPainters; }
		}
		protected virtual void OnStyleChanged() {
			if(StyleChanged != null) StyleChanged(this, EventArgs.Empty);
		}
	}
}
