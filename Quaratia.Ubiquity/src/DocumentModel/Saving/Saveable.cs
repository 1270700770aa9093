/*
 * Base class that keeps the DocumentPersistenceContext given at construction and exposes it
 * read-only.
 */
namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	public abstract class Saveable
	{
		DocumentPersistenceContext _DocumentContext;

		public Saveable( DocumentPersistenceContext ctx ) { _DocumentContext = ctx ; }

		public DocumentPersistenceContext DocumentContext { get { return _DocumentContext ; } }

	}
}
