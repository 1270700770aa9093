using System;
using System.Windows.Forms;
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Drawing;

namespace Quaratia.Ubiquity.DocumentModel.Edit 
{
	/// <summary>
	/// Base class for undoable edits. Commit and RollBack raise the Committed and RolledBack
	/// events, so overrides do their own work and then call the base method. With no handlers
	/// attached, nothing happens.
	/// </summary>
	public abstract class DocumentEdit 
	{
		public event EventHandler Committed;

		public event EventHandler RolledBack;

		protected virtual void OnCommitted(EventArgs e)
		{
			if (Committed != null)
				Committed(this, e);
		}

		protected virtual void OnRolledBack(EventArgs e)
		{
			if (RolledBack != null)
				RolledBack(this, e);
		}


		public virtual void Commit()
		{
			this.OnCommitted(EventArgs.Empty);
		}

		public virtual void RollBack()
		{
			this.OnRolledBack(EventArgs.Empty);
		}
	}

}
