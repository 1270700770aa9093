using System;

namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	/// <summary>
	/// Names the entry key under which a property is saved.
	/// </summary>
	[AttributeUsage(AttributeTargets.Method | AttributeTargets.Property)]
	public class PersistableAttributeAttribute : Attribute
	{
		private string _Key;

		public PersistableAttributeAttribute(string key)
		{
			_Key = key;
		}

		public string Key
		{
			get
			{
				return _Key;
			}
		}
	}
}
