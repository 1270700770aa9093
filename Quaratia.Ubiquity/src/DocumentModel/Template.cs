/*
 * Defines a page fragment of the Template kind, reporting that fragment type and the
 * Quaratia:Template type name to its base.
 */
using System;

namespace Quaratia.Ubiquity.DocumentModel {
	public class Template : PageFragment {
		public Template(PersistableDocument doc)
			: base(false, doc) {
		}
		public Template(PersistableDocument doc, Guid id)
			: base(doc, id) {
		}

		protected override PageFragmentType FragmentType {
			get { return PageFragmentType.Template; }
		}
		public override string TypeName {
			get { return "Quaratia:Template"; }
		}
	}
}
