/*
 * A page fragment that carries an extra Guid alongside its base fragment data. The Guid is kept
 * unchanged on Copy and is saved and loaded as a string under the "reference-identifier" entry.
 */
using System;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class Reference : PageFragment
	{
		private Guid _ReferenceIdentifier;

		public Reference(PersistableDocument doc, Guid id):base(doc, id)
		{
		}
		/// <summary>
		/// A new reference gets a fresh identifier. The id-taking constructor leaves it empty until
		/// Load reads it.
		/// </summary>
		public Reference(PersistableDocument doc) : base(false, doc)
		{
			_ReferenceIdentifier = Guid.NewGuid();
		}

		protected override PageFragmentType FragmentType
		{
			get { return PageFragmentType.Reference; }
		}

		public override string TypeName
		{
			get { return "Quaratia:Reference"; }
		}

		public Guid ReferenceIdentifier
		{
			get { return _ReferenceIdentifier; }
		}

		public override PageFragment Copy(PersistableDocument doc)
		{
			Reference rf = (Reference)(base.Copy(doc));
			// The copy keeps the same ReferenceIdentifier, so the original and the copy report
			// equal values.
			rf._ReferenceIdentifier = _ReferenceIdentifier;
			return rf;
		}

        public override void Save(DocumentSavingContext.ObjectSavingContext ctx)
		{
			base.Save(ctx);
			ctx.SaveEntry("reference-identifier", new Scalar(_ReferenceIdentifier.ToString(), ctx.DocumentContext));
		}

		public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			base.Load(ctx);
			// The entry must be a Scalar whose Value is a Guid string, as Save writes it. A
			// malformed string makes the Guid constructor throw FormatException.
			_ReferenceIdentifier = new Guid((string) ((Scalar) ctx.GetEntry("reference-identifier")).Value);
		}
	}
}
