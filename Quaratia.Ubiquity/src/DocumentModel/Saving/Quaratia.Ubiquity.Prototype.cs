/*
 * Declares the four scalar kinds that saved values are typed by: String, Integer, Single and
 * Double. The file holds only this enum; none of the types brought in by its using directives
 * appear in its code.
 */
using System;
using System.Windows.Forms;
using System.Net.Mime;

using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Collections;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.Libraries;


using MouseButtons = System.Windows.Forms.MouseButtons;
using Cursor = System.Windows.Forms.Cursor;
using CheckState = System.Windows.Forms.CheckState;

namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	public enum ScalarType
	{
		String, Integer, Single, Double
	}
}
