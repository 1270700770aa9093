/*
 * Persistable holder for a single name string, with a settable Name, a fixed type name, and Save
 * and Load that write and read the value under the entry name.
 */
using System;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
	public class PropertyName : PersistableObject
	{
		public PropertyName(PersistableDocument doc) : base(doc) {}

		public PropertyName(PersistableDocument doc,Guid id) : base(doc, id) { }

		private string _Name;
		public string Name 
		{
			get
			{
				return _Name;
			}
			set
			{
				_Name = value;
			}
		}

		public override string TypeName
		{ 
			get 
			{
				return "Quaratia:PropertyName";
			}
		}

		public override void Save(Quaratia.Ubiquity.DocumentModel.Saving.DocumentSavingContext.ObjectSavingContext ctx)
		{
			ctx.SaveEntry( "name",					new Quaratia.Ubiquity.DocumentModel.Saving.Scalar(_Name, ctx.DocumentContext));
		}

		public override void Load(Quaratia.Ubiquity.DocumentModel.Saving.DocumentLoadingContext.ObjectLoadingContext ctx)
		{
			// Expects the entry to be a Scalar whose value is a string; any other type throws
			// InvalidCastException.
			_Name = (string) ((Scalar) ctx.GetEntry("name")).Value;
		}
	}
}
