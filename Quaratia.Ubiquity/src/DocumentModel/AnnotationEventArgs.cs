/*
 * Event data that carries one persistable object, fixed at construction and exposed read-only
 * through Object.
 */
using System;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class AnnotationEventArgs : EventArgs
	{
		private PersistableObject _Object;

		public AnnotationEventArgs(PersistableObject c)
		{
			_Object = c;
		}

		public PersistableObject Object
		{
			get
			{
				return _Object;
			}
		}
	}
}
