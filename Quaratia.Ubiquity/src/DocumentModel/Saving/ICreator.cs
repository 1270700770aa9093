/*
 * Declares a factory, identified by a type name, that builds a persistable object for a given id.
 */
using System;

namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	public interface ICreator
	{
		string TypeName { get; }

		PersistableObject Create(Guid id);
	}
}
