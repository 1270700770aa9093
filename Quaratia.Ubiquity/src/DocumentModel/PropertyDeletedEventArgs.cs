/*
 * Event data for a deleted property. It holds the property's name and data type, captured at
 * construction and read-only, so handlers still know what was removed.
 */
using System;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class PropertyDeletedEventArgs : EventArgs
	{
		private string _DeletedPropertyName;
		private DocumentDataType _DeletedPropertyType;
		public PropertyDeletedEventArgs(string propertyName, DocumentDataType type)
		{
			_DeletedPropertyName = propertyName;
			_DeletedPropertyType = type;
		}
		public string DeletedPropertyName
		{
			get { return _DeletedPropertyName; }
		}
		public DocumentDataType DeletedPropertyType
		{
			get { return _DeletedPropertyType; }
		}
	}
}
