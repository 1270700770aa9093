/*
 * Declares an item held in a library: it has a renamable name, an icon and a settable parent
 * library. It raises an event on rename and supplies data for drag and drop.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.Libraries;
using Quaratia.Ubiquity.DocumentModel.Objects;

namespace Quaratia.Ubiquity.Libraries
{
	public interface ILibraryElement
	{
		string Name
		{
			get;
			set;
		}

		event EventHandler Renamed;

		Image LibraryIcon
		{
			get;
			set;
		}

		Library ParentLibrary
		{
			get;
			set;
		}

		/// <summary>
		/// Only a getter is declared, so implementers supply the drag data but callers cannot
		/// assign it.
		/// </summary>
		IDataObject DropData
		{
			get;
		}
	}
}
