// Stand-in for the view styles of the DevExpress.Utils library (ViewStyle, ViewStyleEx, their
// options and the named style table), written from the calls in the tree list (001) and the
// client (003), not from DevExpress's code. Colours and fonts are plain System.Drawing values.
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using DevExpress.Utils.Serializing;

namespace DevExpress.Utils {
	public enum HorzAlignment { Default, Near, Center, Far }
	public enum VertAlignment { Default, Top, Center, Bottom }

	/// <summary>
	/// Which values a style takes from itself; the ones not flagged come from its parent style.
	/// </summary>
	[Flags]
	public enum StyleOptions {
		StyleEnabled = 1, UseBackColor = 2, UseForeColor = 4, UseFont = 8, UseHorzAlignment = 16,
		UseVertAlignment = 32, UseWordWrap = 64, UseImage = 128, UseBackColor2 = 256, EnabledAll = 512,
		Enabled = StyleEnabled
	}

	public delegate HorzAlignment ViewStyleGetDefaultHorzAlignment(ViewStyle style);

	/// <summary>
	/// Colours, font and text layout of one painted element. Values not flagged in Options are read
	/// from the parent style (RealParent, or the style named ParentStyleName in the same table).
	/// </summary>
	public class ViewStyle {
		string styleName = "", parentStyleName = "";
		Font font;
		Color backColor = SystemColors.Window, foreColor = SystemColors.WindowText;
		HorzAlignment hAlignment = HorzAlignment.Default;
		VertAlignment vAlignment = VertAlignment.Default;
		bool wordWrap = false, ellipsis = false, isInternal = false;
		Image backgroundImage;
		StyleOptions options = DefaultStyleOptions;
		ViewStyle realParent;
		internal ViewStyleHashtable owner;
		int lockUpdate = 0;
		Brush backBrush, foreBrush;
		Pen backPen;

		public ViewStyle() { }
		public ViewStyle(string styleName, string boundProperty, Font font, string parentName, StyleOptions options,
			bool enabled, bool wordWrap, bool ellipsis, HorzAlignment hAlignment, VertAlignment vAlignment,
			Image backgroundImage, Color backColor, Color foreColor) {
			this.styleName = styleName;
			this.font = font;
			this.parentStyleName = parentName == null ? "" : parentName;
			this.options = enabled ? options : options & ~StyleOptions.StyleEnabled;
			this.wordWrap = wordWrap;
			this.ellipsis = ellipsis;
			this.hAlignment = hAlignment;
			this.vAlignment = vAlignment;
			this.backgroundImage = backgroundImage;
			this.backColor = backColor;
			this.foreColor = foreColor;
		}

		public static Font DefaultFont { get { return System.Windows.Forms.Control.DefaultFont; } }
		public static StyleOptions DefaultStyleOptions {
			get { return (StyleOptions)1023; }
		}

		public event EventHandler Changed;
		public event ViewStyleGetDefaultHorzAlignment GetDefaultHorzAlignment;

		[XtraSerializableProperty]
		public string StyleName { get { return styleName; } set { styleName = value; } }
		[XtraSerializableProperty]
		public string ParentStyleName {
			get { return parentStyleName; }
			set { parentStyleName = value == null ? "" : value; OnChanged(); }
		}
		/// <summary>
		/// A parent set directly wins; otherwise the style named ParentStyleName in the same table.
		/// </summary>
		public ViewStyle RealParent {
			get {
				if(realParent != null) return realParent;
				if(owner == null || parentStyleName.Length == 0 || parentStyleName == styleName) return null;
				return owner[parentStyleName];
			}
			set { realParent = value; OnChanged(); }
		}
		bool FromParent(StyleOptions flag) {
			return (options & flag) == 0 && RealParent != null;
		}
		[XtraSerializableProperty]
		public StyleOptions Options { get { return options; } set { options = value; OnChanged(); } }
		[XtraSerializableProperty]
		public Color BackColor {
			get { return FromParent(StyleOptions.UseBackColor) ? RealParent.BackColor : backColor; }
			set { backColor = value; OnChanged(); }
		}
		[XtraSerializableProperty]
		public Color ForeColor {
			get { return FromParent(StyleOptions.UseForeColor) ? RealParent.ForeColor : foreColor; }
			set { foreColor = value; OnChanged(); }
		}
		[XtraSerializableProperty]
		public Font Font {
			get {
				if(FromParent(StyleOptions.UseFont)) return RealParent.Font;
				return font == null ? DefaultFont : font;
			}
			set { font = value; OnChanged(); }
		}
		[XtraSerializableProperty]
		public HorzAlignment HAlignment {
			get { return FromParent(StyleOptions.UseHorzAlignment) ? RealParent.HAlignment : hAlignment; }
			set { hAlignment = value; OnChanged(); }
		}
		[XtraSerializableProperty]
		public VertAlignment VAlignment {
			get { return FromParent(StyleOptions.UseVertAlignment) ? RealParent.VAlignment : vAlignment; }
			set { vAlignment = value; OnChanged(); }
		}
		[XtraSerializableProperty]
		public bool WordWrap {
			get { return FromParent(StyleOptions.UseWordWrap) ? RealParent.WordWrap : wordWrap; }
			set { wordWrap = value; OnChanged(); }
		}
		public Image BackgroundImage {
			get { return FromParent(StyleOptions.UseImage) ? RealParent.BackgroundImage : backgroundImage; }
			set { backgroundImage = value; OnChanged(); }
		}
		public bool CanDelete { get { return !isInternal; } }
		public void SetStyleAsInternal() { isInternal = true; }

		public Brush BackBrush {
			get {
				Color c = BackColor;
				if(backBrush == null || ((SolidBrush)backBrush).Color != c) backBrush = new SolidBrush(c);
				return backBrush;
			}
		}
		public Brush ForeBrush {
			get {
				Color c = ForeColor;
				if(foreBrush == null || ((SolidBrush)foreBrush).Color != c) foreBrush = new SolidBrush(c);
				return foreBrush;
			}
		}
		public Pen BackPen {
			get {
				Color c = BackColor;
				if(backPen == null || backPen.Color != c) backPen = new Pen(c);
				return backPen;
			}
		}
		/// <summary>
		/// The default horizontal alignment is asked of the GetDefaultHorzAlignment handler and is
		/// Near without one.
		/// </summary>
		public StringFormat StrFormat {
			get {
				StringFormat sf = new StringFormat();
				HorzAlignment h = HAlignment;
				if(h == HorzAlignment.Default && GetDefaultHorzAlignment != null) h = GetDefaultHorzAlignment(this);
				sf.Alignment = h == HorzAlignment.Center ? StringAlignment.Center : (h == HorzAlignment.Far ? StringAlignment.Far : StringAlignment.Near);
				VertAlignment v = VAlignment;
				sf.LineAlignment = v == VertAlignment.Top ? StringAlignment.Near : (v == VertAlignment.Bottom ? StringAlignment.Far : StringAlignment.Center);
				if(!WordWrap) sf.FormatFlags |= StringFormatFlags.NoWrap;
				sf.Trimming = ellipsis ? StringTrimming.EllipsisCharacter : StringTrimming.Character;
				return sf;
			}
		}
		public SizeF CalcTextSize(Graphics g, string text, int width) {
			if(width <= 0) return g.MeasureString(text, Font, new PointF(0, 0), StrFormat);
			return g.MeasureString(text, Font, width, StrFormat);
		}

		/// <summary>
		/// Copies the own values (not the inherited ones) and the parent links.
		/// </summary>
		public virtual void AssignTo(ViewStyle dest) {
			dest.BeginUpdate();
			dest.parentStyleName = parentStyleName;
			dest.realParent = realParent;
			dest.owner = dest.owner == null ? owner : dest.owner;
			dest.font = font;
			dest.backColor = backColor;
			dest.foreColor = foreColor;
			dest.hAlignment = hAlignment;
			dest.vAlignment = vAlignment;
			dest.wordWrap = wordWrap;
			dest.ellipsis = ellipsis;
			dest.backgroundImage = backgroundImage;
			dest.options = options;
			dest.EndUpdate();
		}
		public virtual bool IsFieldsEqualTo(ViewStyle style) {
			if(style == null) return false;
			return style.parentStyleName == parentStyleName && Equals(style.Font, Font) &&
				style.backColor == backColor && style.foreColor == foreColor &&
				style.hAlignment == hAlignment && style.vAlignment == vAlignment &&
				style.wordWrap == wordWrap && style.options == options;
		}

		public void BeginUpdate() { lockUpdate++; }
		public void EndUpdate() {
			if(--lockUpdate == 0) OnChanged();
		}
		public void CancelUpdate() { lockUpdate--; }
		protected virtual void OnChanged() {
			if(lockUpdate != 0) return;
			if(Changed != null) Changed(this, EventArgs.Empty);
		}
	}

	/// <summary>
	/// A view style with a second back colour for gradient fills (used by the nav bar).
	/// </summary>
	public class ViewStyleEx : ViewStyle {
		Color backColor2;
		LinearGradientMode gradientMode;
		public ViewStyleEx(string styleName, string boundProperty, string parentName, bool enabled, bool wordWrap, bool ellipsis,
			HorzAlignment hAlignment, VertAlignment vAlignment, Image backgroundImage, Color backColor, Color foreColor,
			Color backColor2, LinearGradientMode gradientMode)
			: this(styleName, boundProperty, parentName, DefaultStyleOptions, enabled, wordWrap, ellipsis, hAlignment, vAlignment,
			backgroundImage, backColor, foreColor, backColor2, gradientMode) {
		}
		public ViewStyleEx(string styleName, string boundProperty, string parentName, StyleOptions options, bool enabled, bool wordWrap, bool ellipsis,
			HorzAlignment hAlignment, VertAlignment vAlignment, Image backgroundImage, Color backColor, Color foreColor,
			Color backColor2, LinearGradientMode gradientMode)
			: base(styleName, boundProperty, null, parentName, options, enabled, wordWrap, ellipsis, hAlignment, vAlignment,
			backgroundImage, backColor, foreColor) {
			this.backColor2 = backColor2;
			this.gradientMode = gradientMode;
		}
		/// <summary>
		/// Fills with the gradient when a second colour is set, otherwise with the back colour.
		/// </summary>
		public void FillBackground(Graphics g, Rectangle r) {
			if(r.Width <= 0 || r.Height <= 0) return;
			if(backColor2.IsEmpty) {
				g.FillRectangle(BackBrush, r);
				return;
			}
			using(LinearGradientBrush b = new LinearGradientBrush(r, BackColor, backColor2, gradientMode))
				g.FillRectangle(b, r);
		}
	}

	public class CheckIsNeedSerializeStyleEventArgs : EventArgs {
		ViewStyle style;
		bool needSerialize = true;
		public CheckIsNeedSerializeStyleEventArgs(ViewStyle style) { this.style = style; }
		public ViewStyle Style { get { return style; } }
		public bool NeedSerialize { get { return needSerialize; } set { needSerialize = value; } }
	}
	public delegate void CheckIsNeedSerializeStyleEventHandler(object sender, CheckIsNeedSerializeStyleEventArgs e);

	/// <summary>
	/// Styles by name. StyleAdded is raised with the new style as sender; a missing name reads as
	/// null.
	/// </summary>
	public class ViewStyleHashtable : Hashtable {
		public event EventHandler StyleAdded;
		public event CheckIsNeedSerializeStyleEventHandler CheckIsNeedSerialize;

		public ViewStyle this[string name] {
			get { return name == null ? null : base[name] as ViewStyle; }
		}
		public bool Contains(string name) { return ContainsKey(name); }
		/// <summary>
		/// Creates and adds an empty style with the given name for the given owner.
		/// </summary>
		public ViewStyle Add(string name, string boundProperty) {
			ViewStyle vs = new ViewStyle(name, boundProperty, null, "", ViewStyle.DefaultStyleOptions, true, false, false,
				HorzAlignment.Default, VertAlignment.Default, null, SystemColors.Window, SystemColors.WindowText);
			AddReplace(name, vs);
			return vs;
		}
		public void AddReplace(string name, ViewStyle style) {
			style.StyleName = name;
			style.owner = this;
			base[name] = style;
			if(StyleAdded != null) StyleAdded(style, EventArgs.Empty);
		}
	}
}
