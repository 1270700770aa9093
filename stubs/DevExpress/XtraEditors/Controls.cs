// Stand-in for DevExpress.XtraEditors.Controls (editor buttons, combo items, border and text
// styles, and the exception and validation arguments of editors), written from the calls in the
// tree list (001) and the client's property tree (003), not from DevExpress's code.
using System;
using System.Collections;
using System.ComponentModel;

namespace DevExpress.XtraEditors.Controls {
	public enum BorderStyles { Default, NoBorder, Simple, Flat, HotFlat, UltraFlat, Style3D }
	public enum ButtonPredefines { Ellipsis, Combo, SpinUp, SpinDown }
	public enum TextEditStyles { Standard, DisableTextEditor, HideTextEditor }
	public enum ExceptionMode { Default, Display, Ignore }

	public class EditorButton {
		ButtonPredefines kind;
		public EditorButton() : this(ButtonPredefines.Ellipsis) { }
		public EditorButton(ButtonPredefines kind) { this.kind = kind; }
		public ButtonPredefines Kind { get { return kind; } set { kind = value; } }
		/// <summary>
		/// The glyph written on the button.
		/// </summary>
		public string Glyph {
			get {
				switch(kind) {
					case ButtonPredefines.Combo: return "\u25BC";
					case ButtonPredefines.SpinUp: return "\u25B2";
					case ButtonPredefines.SpinDown: return "\u25BC";
				}
				return "...";
			}
		}
	}

	public class EditorButtonCollection : CollectionBase {
		public EditorButton this[int index] { get { return (EditorButton)List[index]; } }
		public int Add(EditorButton button) { return List.Add(button); }
		public void AddRange(EditorButton[] buttons) {
			foreach(EditorButton b in buttons) Add(b);
		}
	}

	public class ButtonPressedEventArgs : EventArgs {
		EditorButton button;
		public ButtonPressedEventArgs(EditorButton button) { this.button = button; }
		public EditorButton Button { get { return button; } }
	}
	public delegate void ButtonPressedEventHandler(object sender, ButtonPressedEventArgs e);

	/// <summary>
	/// An entry of a combo box; it shows as its value's text.
	/// </summary>
	public class ComboBoxItem {
		object value;
		public ComboBoxItem(object value) { this.value = value; }
		public object Value { get { return value; } }
		public override string ToString() { return value == null ? "" : value.ToString(); }
	}

	public class ComboBoxItemCollection : CollectionBase {
		public object this[int index] { get { return List[index]; } }
		public int Add(object item) { return List.Add(item); }
	}

	/// <summary>
	/// An error to report: the text, the caption of its message box, and what to do with it.
	/// </summary>
	public class ExceptionEventArgs : EventArgs {
		string errorText, windowCaption = "Error";
		Exception exception;
		ExceptionMode exceptionMode = ExceptionMode.Default;
		public ExceptionEventArgs(string errorText, Exception exception) {
			this.errorText = errorText;
			this.exception = exception;
		}
		public string ErrorText { get { return errorText; } set { errorText = value; } }
		public string WindowCaption { get { return windowCaption; } set { windowCaption = value; } }
		public Exception Exception { get { return exception; } }
		public ExceptionMode ExceptionMode { get { return exceptionMode; } set { exceptionMode = value; } }
	}

	public class InvalidValueExceptionEventArgs : ExceptionEventArgs {
		object value;
		public InvalidValueExceptionEventArgs(string errorText, Exception exception, object value) : base(errorText, exception) {
			this.value = value;
		}
		public object Value { get { return value; } }
	}
	public delegate void InvalidValueExceptionEventHandler(object sender, InvalidValueExceptionEventArgs e);

	/// <summary>
	/// The value an editor is about to hand back; a handler may change it or refuse it.
	/// </summary>
	public class BaseContainerValidateEditorEventArgs : EventArgs {
		object value;
		bool valid = true;
		string errorText = "Invalid value";
		public BaseContainerValidateEditorEventArgs(object value) { this.value = value; }
		public object Value { get { return value; } set { this.value = value; } }
		public bool Valid { get { return valid; } set { valid = value; } }
		public string ErrorText { get { return errorText; } set { errorText = value; } }
	}
	public delegate void BaseContainerValidateEditorEventHandler(object sender, BaseContainerValidateEditorEventArgs e);

	public class EditorValueException : Exception {
		public EditorValueException(Exception innerException, string message) : base(message, innerException) { }
	}
}
