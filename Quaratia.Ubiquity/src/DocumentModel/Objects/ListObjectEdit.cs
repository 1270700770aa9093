/*
 * Records an undoable change to a list object's options and multiple-selection flag. The
 * constructor captures the object's current values, Commit assigns the new ones, and RollBack puts
 * the captured ones back, each before calling the base.
 */
using System.Collections;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.DocumentModel.Edit;

namespace Quaratia.Ubiquity.DocumentModel.Objects
{
	public class ListObjectEdit : DocumentEdit
	{
		ListObject _EditedObject;

		ArrayList _OldOptions;
		bool _OldMultiple;

		ArrayList _NewOptions;
		bool _NewMultiple;

		public ListObjectEdit(ListObject lo, ArrayList newOptions, bool newMultiple)
		{
			_EditedObject = lo;
			_OldOptions = lo.Options;
			_OldMultiple = lo.Multiple;
			_NewOptions = newOptions;
			_NewMultiple = newMultiple;
		}

		public ListObject EditedObject
		{
			get { return _EditedObject; }
		}

		public override void Commit()
		{
			_EditedObject.Options = _NewOptions;
			_EditedObject.Multiple = _NewMultiple;

			base.Commit();
		}

		public override void RollBack()
		{
			_EditedObject.Options = _OldOptions;
			_EditedObject.Multiple = _OldMultiple;
			base.RollBack ();
		}
	}
}
