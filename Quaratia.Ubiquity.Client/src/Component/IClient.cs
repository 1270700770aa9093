using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Edit;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// The host the components plug into: it owns the main window and the document, tells which
	/// object is being edited (the outer object, e.g. a page) and which one is selected in it (the
	/// inner object), merges the components' menus and toolbars, and keeps the undo stack.
	/// </summary>
	public interface IClient
	{
		event EventHandler OuterObjectChanged;
		event EventHandler BeforeOuterObjectChanged;
		event EventHandler InnerObjectChanged;
		event EventHandler DocumentChanged;
		event EventHandler WorkspaceFocused;
		event EventHandler ClearEditorsRequested;
		event EventHandler BeforeDialogShown;
		event EventHandler AfterDialogShown;
		event EventHandler ReferenceRefreshRequested;
		event EventHandler TextEditCapabilitiesChanged;
		event EventHandler AllowUndoChanged;
		event EventHandler AllowRedoChanged;
		event EventHandler AllowCutCopyChanged;
		event EventHandler AllowPasteChanged;
		event EventHandler AllowSelectAllChanged;
		event EventHandler AllowDeleteChanged;
		event CancelEventHandler ClientClosing;

		PersistableObject OuterObject { get; }
		PersistableObject InnerObject { get; }
		DesignDocument Document { get; }
		Form Form { get; }
		string CurrentFilePath { get; }
		bool WorkspaceIsDialog { get; }
		TextEditController TextEditController { get; }
		TextEditCapabilities TextEditCapabilities { get; set; }
		bool AllowCutCopy { get; }
		bool AllowPaste { get; }
		bool AllowSelectAll { get; }
		bool AllowDelete { get; }
		bool AllowUndo { get; }
		bool AllowRedo { get; }
		ComponentCollection Components { get; }
		ComponentCollection ToolBoxes { get; }
		ComponentCollection Workspaces { get; }

		void SetOuterObject(PersistableObject outerObject);
		void SetOuterObjectDialog(PersistableObject outerObject);
		void SetInnerObject(PersistableObject innerObject);
		void ClearEditors();
		void RequestReferenceRefresh();
		void BringToFront(IToolBox toolBox);
		void ShowContextMenu(Control owner, string name, PointF screenPoint);
		DialogResult ShowDialog(CommonDialog dialog);
		void SetStatusBarCaption(int index, string caption);
		void SetUndoPoint(IComponent component, DocumentEdit edit);
		void Undo();
		void Redo();
		void Cut();
		void Copy();
		void Paste();
		void SelectAll();
		void Delete();
		void LoadDefaultDocument();
		void LoadDocument(string path);
		void SaveDocument(string path);
		void CloseClient();
		void ResetToolboxes();
	}
}
