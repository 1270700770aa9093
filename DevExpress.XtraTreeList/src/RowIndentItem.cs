/*
 * Internal enumeration of row indent item kinds, from None to LastChild.
 */
using System;
namespace DevExpress.XtraTreeList
{
	internal enum RowIndentItem
	{
		None,
		Root,
		FirstRoot,
		LastRoot,
		Parent,
		Single,
		NextChild,
		LastChild
	}
}
