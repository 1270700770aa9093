// Stand-in for DevExpress.XtraEditors.Repository (the repository items: the settings and events of
// an in-place editor, which make the editor control, its view info and its painter), written from
// the calls in the tree list (001) and the client's property tree (003), not from DevExpress's code.
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Drawing;
using DevExpress.XtraEditors.ViewInfo;

namespace DevExpress.XtraEditors.Repository {
	/// <summary>
	/// The settings of one kind of in-place editor. The events it exposes are raised by the editors
	/// it creates, with the editor as sender.
	/// </summary>
	public class RepositoryItem : Component, ISupportInitialize {
		string name = "";
		bool allowFocused = true, autoHeight = true, readOnly = false;
		BorderStyles borderStyle = BorderStyles.Default;

		public event EventHandler EditValueChanged;
		public event EventHandler Enter;
		public event KeyEventHandler KeyDown;
		public event KeyEventHandler KeyUp;
		internal event EventHandler PropertiesChanged;

		public string Name { get { return name; } set { name = value; } }
		public bool AllowFocused { get { return allowFocused; } set { allowFocused = value; } }
		public bool AutoHeight { get { return autoHeight; } set { autoHeight = value; } }
		public BorderStyles BorderStyle { get { return borderStyle; } set { borderStyle = value; OnPropertiesChanged(); } }
		public bool ReadOnly { get { return readOnly; } set { readOnly = value; OnPropertiesChanged(); } }

		public void BeginInit() { }
		public void EndInit() { }

		public virtual BaseEdit CreateEditor() { return new TextEdit(this); }
		public virtual BaseEditViewInfo CreateViewInfo() { return new BaseEditViewInfo(this); }
		public virtual BaseEditPainter CreatePainter() { return new BaseEditPainter(); }
		public virtual string GetDisplayText(object editValue) {
			return editValue == null || editValue is DBNull ? "" : editValue.ToString();
		}

		protected void OnPropertiesChanged() {
			if(PropertiesChanged != null) PropertiesChanged(this, EventArgs.Empty);
		}
		internal void RaiseEditValueChanged(BaseEdit editor) {
			if(EditValueChanged != null) EditValueChanged(editor, EventArgs.Empty);
		}
		internal void RaiseEnter(BaseEdit editor) {
			if(Enter != null) Enter(editor, EventArgs.Empty);
		}
		internal void RaiseKeyDown(BaseEdit editor, KeyEventArgs e) {
			if(KeyDown != null) KeyDown(editor, e);
		}
		internal void RaiseKeyUp(BaseEdit editor, KeyEventArgs e) {
			if(KeyUp != null) KeyUp(editor, e);
		}
	}

	public class RepositoryItemCollection : CollectionBase {
		public RepositoryItem this[int index] { get { return (RepositoryItem)List[index]; } }
		public int Add(RepositoryItem item) { return List.Add(item); }
		public void AddRange(RepositoryItem[] items) {
			foreach(RepositoryItem item in items) Add(item);
		}
	}

	public class RepositoryItemTextEdit : RepositoryItem {
	}

	public class RepositoryItemMemoEdit : RepositoryItemTextEdit {
		public override BaseEdit CreateEditor() { return new MemoEdit(this); }
		public override BaseEditViewInfo CreateViewInfo() { return new MemoEditViewInfo(this); }
	}

	/// <summary>
	/// A text editor with buttons; it starts with one ellipsis button.
	/// </summary>
	public class RepositoryItemButtonEdit : RepositoryItemTextEdit {
		EditorButtonCollection buttons = new EditorButtonCollection();
		BorderStyles buttonsStyle = BorderStyles.Default;
		TextEditStyles textEditStyle = TextEditStyles.Standard;
		public event ButtonPressedEventHandler ButtonClick;
		public event ButtonPressedEventHandler ButtonPressed;

		public RepositoryItemButtonEdit() {
			buttons.Add(new EditorButton());
		}
		public EditorButtonCollection Buttons { get { return buttons; } }
		public BorderStyles ButtonsStyle { get { return buttonsStyle; } set { buttonsStyle = value; } }
		public TextEditStyles TextEditStyle { get { return textEditStyle; } set { textEditStyle = value; OnPropertiesChanged(); } }

		public override BaseEdit CreateEditor() { return new ButtonEdit(this); }
		public override BaseEditViewInfo CreateViewInfo() { return new ButtonEditViewInfo(this); }
		public override BaseEditPainter CreatePainter() { return new ButtonEditPainter(); }
		internal void RaiseButtonClick(BaseEdit editor, ButtonPressedEventArgs e) {
			if(ButtonClick != null) ButtonClick(editor, e);
		}
		internal void RaiseButtonPressed(BaseEdit editor, ButtonPressedEventArgs e) {
			if(ButtonPressed != null) ButtonPressed(editor, e);
		}
	}

	/// <summary>
	/// A one-line editor whose button drops down a memo for long text.
	/// </summary>
	public class RepositoryItemMemoExEdit : RepositoryItemButtonEdit {
		bool showIcon = true;
		public bool ShowIcon { get { return showIcon; } set { showIcon = value; } }
		public override BaseEdit CreateEditor() { return new MemoExEdit(this); }
	}

	/// <summary>
	/// A date editor; its buttons come from the caller. Dates show as short dates.
	/// </summary>
	public class RepositoryItemDateEdit : RepositoryItemButtonEdit {
		public RepositoryItemDateEdit() {
			Buttons.Clear();
		}
		public override BaseEdit CreateEditor() { return new DateEdit(this); }
		public override string GetDisplayText(object editValue) {
			if(editValue is DateTime) return ((DateTime)editValue).ToShortDateString();
			return base.GetDisplayText(editValue);
		}
	}

	/// <summary>
	/// A number editor. With UseCtrlIncrement the arrow keys change the value only with Ctrl held.
	/// </summary>
	public class RepositoryItemSpinEdit : RepositoryItemButtonEdit {
		bool useCtrlIncrement = false;
		public RepositoryItemSpinEdit() {
			Buttons.Clear();
		}
		public bool UseCtrlIncrement { get { return useCtrlIncrement; } set { useCtrlIncrement = value; } }
		public override BaseEdit CreateEditor() { return new SpinEdit(this); }
	}

	/// <summary>
	/// A text editor with a drop-down list of items; QueryPopUp may cancel the drop-down.
	/// </summary>
	public class RepositoryItemComboBox : RepositoryItemButtonEdit {
		ComboBoxItemCollection items = new ComboBoxItemCollection();
		public event CancelEventHandler QueryPopUp;
		public RepositoryItemComboBox() {
			Buttons.Clear();
		}
		public ComboBoxItemCollection Items { get { return items; } }
		public override BaseEdit CreateEditor() { return new ComboBoxEdit(this); }
		internal bool RaiseQueryPopUp(BaseEdit editor) {
			CancelEventArgs e = new CancelEventArgs();
			if(QueryPopUp != null) QueryPopUp(editor, e);
			return !e.Cancel;
		}
	}

	/// <summary>
	/// The editor used for a column that names none: a date editor for dates, a spin editor for
	/// numbers and a text editor otherwise, one shared item per kind.
	/// </summary>
	public class PersistentRepository {
		Hashtable items = new Hashtable();
		public RepositoryItem GetRepositoryItem(Type type) {
			Type kind = typeof(RepositoryItemTextEdit);
			if(type == typeof(DateTime)) kind = typeof(RepositoryItemDateEdit);
			else if(type == typeof(int) || type == typeof(long) || type == typeof(short) || type == typeof(decimal) ||
				type == typeof(double) || type == typeof(float) || type == typeof(byte)) kind = typeof(RepositoryItemSpinEdit);
			RepositoryItem item = (RepositoryItem)items[kind];
			if(item == null) items[kind] = item = (RepositoryItem)Activator.CreateInstance(kind);
			return item;
		}
	}
}
