using Quaratia.Ubiquity;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Objects;

namespace Quaratia.Ubiquity.DocumentModel.Edit {
	/// <summary>
	/// Bundles several edits into one. Commit runs them in array order and RollBack runs them in
	/// reverse, and each raises this edit's own event after all the parts. The array is cloned on
	/// the way in and on the way out.
	/// </summary>
	public class CompositeEdit : DocumentEdit {
		private DocumentEdit[] _Edits = null;

		public CompositeEdit(DocumentEdit[] edits) {
			_Edits = (DocumentEdit[]) edits.Clone();
		}

		public DocumentEdit[] Edits {
			get {
				return (DocumentEdit[]) _Edits.Clone();
			}
		}

		public override void Commit() {
			foreach (DocumentEdit edit in _Edits)
				edit.Commit();

			base.Commit();
		}

		public override void RollBack() {
			// Undone last first, so each edit finds the state its own commit left.
			for (int i = _Edits.Length - 1; i >= 0; i--)
				_Edits[i].RollBack();

			base.RollBack();
		}
	}
}
