// Stand-in for the DevExpress.XtraEditors editor controls (BaseEdit, TextEdit, MemoEdit, ButtonEdit,
// MemoExEdit, DateEdit, SpinEdit, ComboBoxEdit), written from the calls in the tree list (001) and
// the client's property tree (003), not from DevExpress's code. Each one wraps the matching Windows
// Forms control and raises its repository item's events with itself as sender.
using System;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors {
	/// <summary>
	/// An editor control around one inner Windows Forms control. EditValue is the edited value;
	/// a change raises EditValueChanged and marks the editor modified.
	/// </summary>
	public class BaseEdit : Control {
		RepositoryItem properties;
		object editValue;
		bool isModified;
		int lockEvents;
		BorderStyles borderStyle;
		Control inner;

		public event EventHandler EditValueChanged;

		protected internal BaseEdit(RepositoryItem properties) {
			this.properties = properties;
			this.borderStyle = properties.BorderStyle;
			SetStyle(ControlStyles.Selectable, false);
			SetStyle(ControlStyles.ResizeRedraw, true);
			properties.PropertiesChanged += new EventHandler(OnPropertiesChanged);
		}
		/// <summary>
		/// Puts the inner control in place and forwards its focus, key and enter events.
		/// </summary>
		protected void SetInnerControl(Control inner) {
			this.inner = inner;
			inner.Dock = DockStyle.Fill;
			Controls.Add(inner);
			inner.GotFocus += new EventHandler(OnInnerGotFocus);
			inner.LostFocus += new EventHandler(OnInnerLostFocus);
			inner.KeyDown += new KeyEventHandler(OnInnerKeyDown);
			inner.KeyUp += new KeyEventHandler(OnInnerKeyUp);
			UpdatePadding();
			OnPropertiesChanged(properties, EventArgs.Empty);
		}
		public RepositoryItem Properties { get { return properties; } }

		public virtual object EditValue {
			get { return editValue; }
			set {
				if(Equals(editValue, value)) return;
				editValue = value;
				lockEvents++;
				try {
					OnEditValueSet(value);
				}
				finally {
					lockEvents--;
				}
				RaiseEditValueChanged();
			}
		}
		/// <summary>
		/// Shows a value set from code in the inner control.
		/// </summary>
		protected virtual void OnEditValueSet(object value) { }
		/// <summary>
		/// Takes a value the user entered in the inner control.
		/// </summary>
		protected void SetValueFromInner(object value) {
			if(lockEvents != 0 || Equals(editValue, value)) return;
			editValue = value;
			RaiseEditValueChanged();
		}
		void RaiseEditValueChanged() {
			isModified = true;
			if(EditValueChanged != null) EditValueChanged(this, EventArgs.Empty);
			properties.RaiseEditValueChanged(this);
		}
		public bool IsModified { get { return isModified; } set { isModified = value; } }

		public BorderStyles BorderStyle {
			get { return borderStyle; }
			set {
				borderStyle = value;
				UpdatePadding();
				Invalidate();
			}
		}
		void UpdatePadding() {
			Padding = new Padding(borderStyle == BorderStyles.NoBorder ? 0 : 1);
		}
		protected override void OnPaint(PaintEventArgs e) {
			base.OnPaint(e);
			if(borderStyle != BorderStyles.NoBorder)
				e.Graphics.DrawRectangle(SystemPens.ControlDark, 0, 0, Width - 1, Height - 1);
		}
		public new bool Focus() {
			return inner != null ? inner.Focus() : base.Focus();
		}
		public override bool Focused { get { return inner != null ? inner.Focused : base.Focused; } }

		/// <summary>
		/// Colours, font and alignment from the cell's style.
		/// </summary>
		public virtual void ApplyStyle(ViewStyle style) {
			if(style == null) return;
			BackColor = style.BackColor;
			ForeColor = style.ForeColor;
			Font = style.Font;
			if(inner != null) {
				inner.BackColor = style.BackColor;
				inner.ForeColor = style.ForeColor;
				inner.Font = style.Font;
			}
		}
		protected virtual void OnPropertiesChanged(object sender, EventArgs e) { }

		protected override void OnEnter(EventArgs e) {
			base.OnEnter(e);
			properties.RaiseEnter(this);
		}
		void OnInnerGotFocus(object sender, EventArgs e) { OnGotFocus(e); }
		void OnInnerLostFocus(object sender, EventArgs e) { OnLostFocus(e); }
		void OnInnerKeyDown(object sender, KeyEventArgs e) {
			OnKeyDown(e);
			properties.RaiseKeyDown(this, e);
		}
		void OnInnerKeyUp(object sender, KeyEventArgs e) {
			OnKeyUp(e);
			properties.RaiseKeyUp(this, e);
		}
		protected override void Dispose(bool disposing) {
			if(disposing) properties.PropertiesChanged -= new EventHandler(OnPropertiesChanged);
			base.Dispose(disposing);
		}
	}

	/// <summary>
	/// A one-line text box; the text typed is the edit value.
	/// </summary>
	public class TextEdit : BaseEdit {
		protected TextBox textBox = new TextBox();
		protected internal TextEdit(RepositoryItem properties) : base(properties) {
			textBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
			textBox.TextChanged += new EventHandler(OnTextBoxTextChanged);
			SetInnerControl(textBox);
		}
		public override string Text {
			get { return textBox.Text; }
			set { textBox.Text = value; }
		}
		protected override void OnEditValueSet(object value) {
			textBox.Text = Properties.GetDisplayText(value);
		}
		void OnTextBoxTextChanged(object sender, EventArgs e) {
			SetValueFromInner(textBox.Text);
		}
		public override void ApplyStyle(ViewStyle style) {
			base.ApplyStyle(style);
			if(style == null) return;
			HorzAlignment h = style.HAlignment;
			textBox.TextAlign = h == HorzAlignment.Center ? HorizontalAlignment.Center : (h == HorzAlignment.Far ? HorizontalAlignment.Right : HorizontalAlignment.Left);
		}
		protected override void OnPropertiesChanged(object sender, EventArgs e) {
			textBox.ReadOnly = Properties.ReadOnly;
		}
	}

	/// <summary>
	/// A multi-line text box that wraps and takes Enter.
	/// </summary>
	public class MemoEdit : TextEdit {
		protected internal MemoEdit(RepositoryItem properties) : base(properties) {
			textBox.Multiline = true;
			textBox.AcceptsReturn = true;
			textBox.WordWrap = true;
			textBox.ScrollBars = ScrollBars.Vertical;
		}
	}

	/// <summary>
	/// A text box with the item's buttons at the right. Pressing a button raises ButtonPressed and
	/// clicking it ButtonClick. HideTextEditor hides the text box.
	/// </summary>
	public class ButtonEdit : TextEdit {
		protected internal ButtonEdit(RepositoryItemButtonEdit properties) : base(properties) {
			foreach(EditorButton eb in properties.Buttons) {
				ButtonControl b = new ButtonControl(eb);
				b.Width = 17;
				b.Dock = DockStyle.Right;
				b.MouseDown += new MouseEventHandler(OnButtonMouseDown);
				b.Click += new EventHandler(OnButtonClick);
				Controls.Add(b);
			}
			OnPropertiesChanged(properties, EventArgs.Empty);
		}
		public new RepositoryItemButtonEdit Properties { get { return (RepositoryItemButtonEdit)base.Properties; } }
		protected override void OnPropertiesChanged(object sender, EventArgs e) {
			base.OnPropertiesChanged(sender, e);
			textBox.Visible = ((RepositoryItemButtonEdit)base.Properties).TextEditStyle != TextEditStyles.HideTextEditor;
			textBox.ReadOnly = base.Properties.ReadOnly || ((RepositoryItemButtonEdit)base.Properties).TextEditStyle == TextEditStyles.DisableTextEditor;
		}
		void OnButtonMouseDown(object sender, MouseEventArgs e) {
			if(e.Button != MouseButtons.Left) return;
			Properties.RaiseButtonPressed(this, new ButtonPressedEventArgs((EditorButton)((Control)sender).Tag));
		}
		void OnButtonClick(object sender, EventArgs e) {
			EditorButton eb = (EditorButton)((Control)sender).Tag;
			Properties.RaiseButtonClick(this, new ButtonPressedEventArgs(eb));
			OnClickButton(eb);
		}
		protected virtual void OnClickButton(EditorButton button) { }

		/// <summary>
		/// One editor button: a push button with the combo arrow or three dots.
		/// </summary>
		class ButtonControl : Control {
			bool pressed;
			public ButtonControl(EditorButton button) {
				Tag = button;
				SetStyle(ControlStyles.Selectable, false);
				SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.ResizeRedraw, true);
			}
			protected override void OnMouseDown(MouseEventArgs e) {
				pressed = e.Button == MouseButtons.Left;
				Invalidate();
				base.OnMouseDown(e);
			}
			protected override void OnMouseUp(MouseEventArgs e) {
				pressed = false;
				Invalidate();
				base.OnMouseUp(e);
			}
			protected override void OnPaint(PaintEventArgs e) {
				Rectangle r = ClientRectangle;
				ButtonState state = pressed ? ButtonState.Pushed : ButtonState.Normal;
				if(((EditorButton)Tag).Kind == ButtonPredefines.Combo) {
					ControlPaint.DrawComboButton(e.Graphics, r, state);
					return;
				}
				ControlPaint.DrawButton(e.Graphics, r, state);
				int y = r.Height / 2, x = r.Width / 2 - 4;
				for(int i = 0; i < 3; i++) e.Graphics.FillRectangle(SystemBrushes.ControlText, x + i * 3, y, 2, 2);
			}
		}
	}

	/// <summary>
	/// A one-line editor whose button opens a memo below it; OK takes the memo's text.
	/// </summary>
	public class MemoExEdit : ButtonEdit {
		protected internal MemoExEdit(RepositoryItemMemoExEdit properties) : base(properties) { }
		protected override void OnClickButton(EditorButton button) {
			using(Form popup = new Form()) {
				popup.FormBorderStyle = FormBorderStyle.SizableToolWindow;
				popup.ShowInTaskbar = false;
				popup.ControlBox = false;
				popup.StartPosition = FormStartPosition.Manual;
				popup.Location = PointToScreen(new Point(0, Height));
				popup.Size = new Size(Math.Max(Width, 200), 140);
				TextBox memo = new TextBox();
				memo.Multiline = true;
				memo.AcceptsReturn = true;
				memo.ScrollBars = ScrollBars.Vertical;
				memo.Dock = DockStyle.Fill;
				memo.Text = Text;
				memo.ReadOnly = Properties.ReadOnly;
				Panel bar = new Panel();
				bar.Dock = DockStyle.Bottom;
				bar.Height = 26;
				Button ok = new Button();
				ok.Text = "OK";
				ok.DialogResult = DialogResult.OK;
				ok.Dock = DockStyle.Right;
				Button cancel = new Button();
				cancel.Text = "Cancel";
				cancel.DialogResult = DialogResult.Cancel;
				cancel.Dock = DockStyle.Right;
				bar.Controls.Add(ok);
				bar.Controls.Add(cancel);
				popup.Controls.Add(memo);
				popup.Controls.Add(bar);
				popup.CancelButton = cancel;
				if(popup.ShowDialog(this) == DialogResult.OK && !Properties.ReadOnly) Text = memo.Text;
			}
		}
	}

	/// <summary>
	/// A date picker; the edit value is the picked date.
	/// </summary>
	public class DateEdit : BaseEdit {
		DateTimePicker picker = new DateTimePicker();
		protected internal DateEdit(RepositoryItemDateEdit properties) : base(properties) {
			picker.Format = DateTimePickerFormat.Short;
			picker.ValueChanged += new EventHandler(OnPickerValueChanged);
			SetInnerControl(picker);
		}
		public DateTime DateTime {
			get { return picker.Value.Date; }
			set { EditValue = value.Date; }
		}
		public override string Text {
			get { return picker.Value.ToShortDateString(); }
			set { EditValue = value; }
		}
		/// <summary>
		/// A date, or text that reads as a date, is shown; anything else leaves the picker as it is.
		/// </summary>
		protected override void OnEditValueSet(object value) {
			DateTime d;
			if(value is DateTime) picker.Value = (DateTime)value;
			else if(value != null && DateTime.TryParse(value.ToString(), out d)) picker.Value = d;
		}
		void OnPickerValueChanged(object sender, EventArgs e) {
			SetValueFromInner(picker.Value.Date);
		}
		protected override void OnPropertiesChanged(object sender, EventArgs e) {
			picker.Enabled = !Properties.ReadOnly;
		}
	}

	/// <summary>
	/// A number box with up and down arrows; the edit value is a decimal.
	/// </summary>
	public class SpinEdit : BaseEdit {
		NumericUpDown spin = new NumericUpDown();
		protected internal SpinEdit(RepositoryItemSpinEdit properties) : base(properties) {
			spin.Minimum = decimal.MinValue;
			spin.Maximum = decimal.MaxValue;
			spin.BorderStyle = System.Windows.Forms.BorderStyle.None;
			spin.ValueChanged += new EventHandler(OnSpinValueChanged);
			spin.KeyDown += new KeyEventHandler(OnSpinKeyDown);
			SetInnerControl(spin);
		}
		public new RepositoryItemSpinEdit Properties { get { return (RepositoryItemSpinEdit)base.Properties; } }
		public decimal Value {
			get { return spin.Value; }
			set { EditValue = value; }
		}
		public override string Text {
			get { return spin.Value.ToString(CultureInfo.CurrentCulture); }
			set { EditValue = value; }
		}
		protected override void OnEditValueSet(object value) {
			decimal d;
			if(value == null) return;
			if(decimal.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), NumberStyles.Number, CultureInfo.CurrentCulture, out d))
				spin.Value = d;
		}
		void OnSpinValueChanged(object sender, EventArgs e) {
			SetValueFromInner(spin.Value);
		}
		/// <summary>
		/// With UseCtrlIncrement the arrows step the value only with Ctrl held; plain arrows are
		/// left to the container.
		/// </summary>
		void OnSpinKeyDown(object sender, KeyEventArgs e) {
			if(Properties.UseCtrlIncrement && !e.Control && (e.KeyCode == Keys.Up || e.KeyCode == Keys.Down))
				e.Handled = true;
		}
		protected override void OnPropertiesChanged(object sender, EventArgs e) {
			spin.ReadOnly = base.Properties.ReadOnly;
		}
	}

	/// <summary>
	/// A text box with a drop-down list of the item's entries. QueryPopUp may cancel a drop-down;
	/// the text shown is the edit value.
	/// </summary>
	public class ComboBoxEdit : BaseEdit {
		ComboBox combo = new ComboBox();
		protected internal ComboBoxEdit(RepositoryItemComboBox properties) : base(properties) {
			combo.DropDownStyle = ComboBoxStyle.DropDown;
			foreach(object item in properties.Items) combo.Items.Add(item);
			combo.TextChanged += new EventHandler(OnComboTextChanged);
			combo.SelectedIndexChanged += new EventHandler(OnComboTextChanged);
			combo.DropDown += new EventHandler(OnComboDropDown);
			SetInnerControl(combo);
		}
		public new RepositoryItemComboBox Properties { get { return (RepositoryItemComboBox)base.Properties; } }
		public int SelectedIndex {
			get { return combo.SelectedIndex; }
			set { combo.SelectedIndex = value; }
		}
		public object SelectedItem {
			get { return combo.SelectedItem; }
			set { combo.SelectedItem = value; }
		}
		public override string Text {
			get { return combo.Text; }
			set { combo.Text = value; }
		}
		protected override void OnEditValueSet(object value) {
			string text = Properties.GetDisplayText(value);
			int index = -1;
			for(int i = 0; i < combo.Items.Count; i++)
				if(combo.Items[i].ToString() == text) index = i;
			combo.SelectedIndex = index;
			if(index == -1) combo.Text = text;
		}
		void OnComboTextChanged(object sender, EventArgs e) {
			SetValueFromInner(combo.Text);
		}
		/// <summary>
		/// While the list is open, the arrows, Enter and Escape work the list and are not shown
		/// to the container.
		/// </summary>
		protected override bool ProcessKeyPreview(ref Message m) {
			if(combo.DroppedDown && m.Msg == 0x100) {
				Keys key = (Keys)(int)m.WParam & Keys.KeyCode;
				if(key == Keys.Up || key == Keys.Down || key == Keys.Enter || key == Keys.Escape) return false;
			}
			return base.ProcessKeyPreview(ref m);
		}
		void OnComboDropDown(object sender, EventArgs e) {
			Properties.RaiseButtonPressed(this, new ButtonPressedEventArgs(new EditorButton(ButtonPredefines.Combo)));
			if(!Properties.RaiseQueryPopUp(this)) combo.DroppedDown = false;
		}
		protected override void OnPropertiesChanged(object sender, EventArgs e) {
			combo.Enabled = !base.Properties.ReadOnly;
		}
	}
}
