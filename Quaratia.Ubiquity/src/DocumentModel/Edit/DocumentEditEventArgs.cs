using System;

namespace Quaratia.Ubiquity.DocumentModel.Edit
{
	/// <summary>
	/// Event data carrying one edit.
	/// </summary>
	public class DocumentEditEventArgs : EventArgs
	{
		private DocumentEdit _Edit;

		public DocumentEditEventArgs(DocumentEdit edit)
		{
			_Edit = edit;
		}

		public DocumentEdit Edit
		{
			get
			{
				return _Edit;
			}
		}
	}
}
