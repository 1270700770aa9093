/*
 * Defines a sealed Tree node that can deep-copy itself.
 */
using System;

namespace Quaratia.Ubiquity.DocumentModel {
	public sealed class Tree : Node {
		public Tree(PersistableDocument doc)
			: base(doc) {
		}
		public Tree(PersistableDocument doc, Guid id)
			: base(doc, id) {
		}

		/// <summary>
		/// The copy is built in the same document without passing this tree's id, then both go to
		/// DeepCopyNodeHelper.
		/// </summary>
		public override Node DeepCopy() {
			Tree copy = new Tree(this.ContainingDocument);
			DeepCopyNodeHelper(this, copy);

			return copy;
		}

		public override string TypeName {
			get { return "Quaratia:Tree"; }
		}
	}
}
