using System;

namespace Quaratia.Ubiquity.DocumentModel
{
	/// <summary>
	/// Thrown when a property name is not defined or a value does not fit its property's type.
	/// </summary>
	public class DocumentPropertyException : Exception
	{
		public DocumentPropertyException(string message) : base(message)
		{
		}
	}
}
