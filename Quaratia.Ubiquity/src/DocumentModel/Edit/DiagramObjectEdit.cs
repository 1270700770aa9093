using System;
using System.Collections;
using System.Reflection;

namespace Quaratia.Ubiquity.DocumentModel.Edit
{
	/// <summary>
	/// Sets properties of one diagram object, keyed by property name ("Bold", "FontSize",
	/// "FillColor", ...). Commit keeps the values it replaces, and RollBack puts them back.
	/// </summary>
	public class DiagramObjectEdit : DocumentEdit
	{
		private DiagramObject _EditedObject;
		private Hashtable _NewValues;
		private Hashtable _OldValues = new Hashtable();

		public DiagramObjectEdit(DiagramObject obj, Hashtable newValues)
		{
			_EditedObject = obj;
			// The caller's table may be reused for other objects, so the edit keeps its own copy.
			_NewValues = (Hashtable) newValues.Clone();
		}

		public DiagramObject EditedObject
		{
			get
			{
				return _EditedObject;
			}
		}

		public override void Commit()
		{
			foreach (string name in _NewValues.Keys)
			{
				PropertyInfo property = _EditedObject.GetType().GetProperty(name);
				_OldValues[name] = property.GetValue(_EditedObject, null);
				property.SetValue(_EditedObject, _NewValues[name], null);
			}

			base.Commit();
		}

		public override void RollBack()
		{
			foreach (string name in _OldValues.Keys)
				_EditedObject.GetType().GetProperty(name).SetValue(_EditedObject, _OldValues[name], null);

			base.RollBack();
		}
	}
}
