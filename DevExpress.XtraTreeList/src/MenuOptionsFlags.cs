/*
 * Bit flags that turn the column menu and footer menu on independently.
 */
using System;
namespace DevExpress.XtraTreeList {
	[Flags]
	public enum MenuOptionsFlags {
		None = 0x0,
		EnableColumnMenu = 0x01,
		EnableFooterMenu = 0x2
	}
}
