using System;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// The editor filling the window's middle. The client shows the workspace whose
	/// EditorTypeNames hold the TypeName of the outer object, and routes the Edit commands to it.
	/// </summary>
	public class WorkspaceBase : UserControl, IComponent
	{
		private ComponentResources _Resources = new ComponentResources();
		private IClient _Client;
		private ContextMenu _ContextMenu;
		private bool _AllowCutCopy;
		private bool _AllowPaste;
		private bool _AllowSelectAll;
		private bool _AllowDelete;

		public event EventHandler CaptionChanged;

		/// <summary>
		/// Raised when one of the Allow flags changes, so the client can pass it on.
		/// </summary>
		internal event EventHandler AllowChanged;

		public ComponentResources Resources
		{
			get
			{
				return _Resources;
			}
		}

		public IClient Client
		{
			get
			{
				return _Client;
			}
			set
			{
				_Client = value;
				OnClientBound(EventArgs.Empty);
			}
		}

		protected virtual void OnClientBound(EventArgs e)
		{
		}

		/// <summary>
		/// Hides Control.ContextMenu, so the workspace's code reaches the framework's type.
		/// </summary>
		public new ContextMenu ContextMenu
		{
			get
			{
				return _ContextMenu;
			}
		}

		public virtual string Caption
		{
			get
			{
				return "";
			}
		}

		public virtual string[] EditorTypeNames
		{
			get
			{
				return new string[0];
			}
		}

		public virtual PersistableObject EditObjectRoot
		{
			get
			{
				return null;
			}
		}

		public bool CanEditObject(PersistableObject obj)
		{
			return obj != null && Array.IndexOf(EditorTypeNames, obj.TypeName) >= 0;
		}

		protected virtual void OnCaptionChanged(EventArgs e)
		{
			if (CaptionChanged != null)
				CaptionChanged(this, e);
		}

		public virtual void Cut()
		{
		}

		public virtual void Copy()
		{
		}

		public virtual void Paste()
		{
		}

		public virtual void SelectAll()
		{
		}

		public virtual void Delete()
		{
		}

		public bool AllowCutCopy
		{
			get
			{
				return _AllowCutCopy;
			}
			set
			{
				_AllowCutCopy = value;
				OnAllowChanged();
			}
		}

		public bool AllowPaste
		{
			get
			{
				return _AllowPaste;
			}
			set
			{
				_AllowPaste = value;
				OnAllowChanged();
			}
		}

		public bool AllowSelectAll
		{
			get
			{
				return _AllowSelectAll;
			}
			set
			{
				_AllowSelectAll = value;
				OnAllowChanged();
			}
		}

		public bool AllowDelete
		{
			get
			{
				return _AllowDelete;
			}
			set
			{
				_AllowDelete = value;
				OnAllowChanged();
			}
		}

		private void OnAllowChanged()
		{
			if (AllowChanged != null)
				AllowChanged(this, EventArgs.Empty);
		}
	}
}
