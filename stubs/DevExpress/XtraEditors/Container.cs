// Stand-in for DevExpress.XtraEditors.Container (a control that hosts in-place editors, and the
// helper that opens, validates and closes them), written from the calls in the tree list (001) and
// the client's property tree (003), not from DevExpress's code.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Drawing;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors.Container {
	public class UpdateEditorInfoArgs {
		bool readOnly;
		Rectangle bounds;
		ViewStyle style;
		object editValue;
		UserLookAndFeel lookAndFeel;
		public UpdateEditorInfoArgs(bool readOnly, Rectangle bounds, ViewStyle style, object editValue, UserLookAndFeel lookAndFeel) {
			this.readOnly = readOnly;
			this.bounds = bounds;
			this.style = style;
			this.editValue = editValue;
			this.lookAndFeel = lookAndFeel;
		}
		public bool ReadOnly { get { return readOnly; } }
		public Rectangle Bounds { get { return bounds; } }
		public ViewStyle Style { get { return style; } }
		public object EditValue { get { return editValue; } }
		public UserLookAndFeel LookAndFeel { get { return lookAndFeel; } }
	}

	/// <summary>
	/// A painted control that hosts in-place editors made from its repository items.
	/// IsLoading holds between BeginInit and EndInit; OnLoaded runs once, when the handle exists
	/// and loading is over, and IsInitialized is true from then on.
	/// </summary>
	public class EditorContainer : Control, ISupportInitialize {
		EditorContainerHelper containerHelper;
		RepositoryItemCollection repositoryItems = new RepositoryItemCollection();
		UserLookAndFeel lookAndFeel;
		ToolTipController toolTipController;
		int lockInit = 0;
		bool initialized = false;

		public EditorContainer() {
			lookAndFeel = new UserLookAndFeel();
			SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer |
				ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
			ToolTipController = ToolTipController.DefaultController;
		}
		protected virtual EditorContainerHelper CreateHelper() { return new EditorContainerHelper(this); }
		[Browsable(false)]
		public EditorContainerHelper ContainerHelper {
			get {
				if(containerHelper == null) containerHelper = CreateHelper();
				return containerHelper;
			}
		}
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public RepositoryItemCollection RepositoryItems { get { return repositoryItems; } }
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public UserLookAndFeel LookAndFeel { get { return lookAndFeel; } }
		/// <summary>
		/// The controller that shows this control's tips, when it gives them.
		/// </summary>
		public ToolTipController ToolTipController {
			get { return toolTipController; }
			set {
				if(toolTipController == value) return;
				if(toolTipController != null) toolTipController.RemoveClientControl(this);
				toolTipController = value;
				if(toolTipController != null && this is IToolTipControlClient) toolTipController.AddClientControl(this);
			}
		}
		[Browsable(false)]
		public bool IsLoading { get { return lockInit != 0; } }
		[Browsable(false)]
		public bool IsInitialized { get { return initialized; } }
		public virtual void BeginInit() { lockInit++; }
		public virtual void EndInit() {
			if(--lockInit == 0 && IsHandleCreated) CheckLoaded();
		}
		protected override void OnHandleCreated(EventArgs e) {
			base.OnHandleCreated(e);
			if(!IsLoading) CheckLoaded();
		}
		void CheckLoaded() {
			if(initialized) return;
			initialized = true;
			OnLoaded();
		}
		protected virtual void OnLoaded() { }
		protected override void Dispose(bool disposing) {
			if(disposing) {
				if(containerHelper != null) containerHelper.Dispose();
				ToolTipController = null;
			}
			base.Dispose(disposing);
		}
	}

	/// <summary>
	/// Opens one editor at a time inside its container and closes it again. The container's
	/// reactions to the editor (value changed, focus, validation, invalid values) are the virtual
	/// On*/Raise* methods, which a container's own helper overrides.
	/// </summary>
	public class EditorContainerHelper : IDisposable {
		EditorContainer owner;
		BaseEdit activeEditor;
		int lockFocus = 0;
		bool allowHideException = false;
		PersistentRepository defaultRepository = new PersistentRepository();
		Hashtable painters = new Hashtable();

		public EditorContainerHelper(EditorContainer owner) { this.owner = owner; }
		public EditorContainer Owner { get { return owner; } }
		public BaseEdit ActiveEditor { get { return activeEditor; } }
		public PersistentRepository DefaultRepository { get { return defaultRepository; } }
		/// <summary>
		/// When set, an invalid value that was not ignored throws HideException to stop the action
		/// that caused it.
		/// </summary>
		public bool AllowHideException { get { return allowHideException; } set { allowHideException = value; } }
		public int InternalFocusLock { get { return lockFocus; } }
		public void BeginLockFocus() { lockFocus++; }
		public void EndLockFocus() { lockFocus--; }

		/// <summary>
		/// One painter per repository item.
		/// </summary>
		public virtual BaseEditPainter GetPainter(RepositoryItem item) {
			BaseEditPainter p = (BaseEditPainter)painters[item];
			if(p == null) painters[item] = p = item.CreatePainter();
			return p;
		}

		/// <summary>
		/// Makes the item's editor over the given bounds with the cell's style and value, and gives
		/// it the focus; its value changes and focus moves are passed on from then on.
		/// </summary>
		public virtual void ActivateEditor(RepositoryItem item, UpdateEditorInfoArgs args) {
			if(activeEditor != null) DeactivateEditor(false);
			BaseEdit editor = item.CreateEditor();
			editor.Bounds = args.Bounds;
			editor.ApplyStyle(args.Style);
			activeEditor = editor;
			BeginLockFocus();
			try {
				// The value is set once the inner control exists, so that making its window does
				// not count as an edit.
				owner.Controls.Add(editor);
				editor.EditValue = args.EditValue;
				editor.IsModified = false;
				editor.EditValueChanged += new EventHandler(OnEditorValueChanged);
				editor.GotFocus += new EventHandler(OnEditorGotFocus);
				editor.LostFocus += new EventHandler(OnEditorLostFocus);
				editor.Focus();
			}
			finally {
				EndLockFocus();
			}
		}
		/// <summary>
		/// Removes and disposes the editor; with setFocus the container takes the focus back.
		/// </summary>
		public virtual void DeactivateEditor(bool setFocus) {
			BaseEdit editor = activeEditor;
			if(editor == null) return;
			activeEditor = null;
			editor.EditValueChanged -= new EventHandler(OnEditorValueChanged);
			editor.GotFocus -= new EventHandler(OnEditorGotFocus);
			editor.LostFocus -= new EventHandler(OnEditorLostFocus);
			BeginLockFocus();
			try {
				if(setFocus) owner.Focus();
				owner.Controls.Remove(editor);
				editor.Dispose();
			}
			finally {
				EndLockFocus();
			}
		}
		/// <summary>
		/// Lets the container check or change the editor's value. A refused value is reported as
		/// an invalid value and false is returned.
		/// </summary>
		public virtual bool ValidateEditor() {
			if(activeEditor == null) return true;
			BaseContainerValidateEditorEventArgs e = new BaseContainerValidateEditorEventArgs(activeEditor.EditValue);
			RaiseValidatingEditor(e);
			if(!e.Valid) {
				OnInvalidValueException(new WarningException(e.ErrorText), e.Value);
				return false;
			}
			if(!Equals(e.Value, activeEditor.EditValue)) activeEditor.EditValue = e.Value;
			return true;
		}
		/// <summary>
		/// The container may choose how the error is handled: Ignore drops it, Display and Default
		/// show it in a message box.
		/// </summary>
		public virtual void OnInvalidValueException(Exception e, object value) {
			InvalidValueExceptionEventArgs args = new InvalidValueExceptionEventArgs(e.Message, e, value);
			RaiseInvalidValueException(args);
			if(args.ExceptionMode == ExceptionMode.Ignore) return;
			MessageBox.Show(owner, args.ErrorText, args.WindowCaption, MessageBoxButtons.OK, MessageBoxIcon.Error);
			if(activeEditor != null) {
				BeginLockFocus();
				try {
					activeEditor.Focus();
				}
				finally {
					EndLockFocus();
				}
			}
			if(AllowHideException) throw new HideException();
		}

		void OnEditorValueChanged(object sender, EventArgs e) { OnActiveEditor_ValueChanged(sender, e); }
		void OnEditorGotFocus(object sender, EventArgs e) { OnActiveEditor_GotFocus(sender, e); }
		void OnEditorLostFocus(object sender, EventArgs e) { OnActiveEditor_LostFocus(sender, e); }
		protected virtual void OnActiveEditor_ValueChanged(object sender, EventArgs e) { }
		protected virtual void OnActiveEditor_GotFocus(object sender, EventArgs e) { }
		protected virtual void OnActiveEditor_LostFocus(object sender, EventArgs e) { }
		protected virtual void RaiseValidatingEditor(BaseContainerValidateEditorEventArgs e) { }
		protected virtual void RaiseInvalidValueException(InvalidValueExceptionEventArgs e) { }

		public virtual void Dispose() {
			DeactivateEditor(false);
		}
	}
}
