/*
 * Plain enumeration of view border styles, starting with None at zero.
 */
using System;
namespace DevExpress.XtraTreeList {
	public enum ViewBorderStyle {
		None,
		Single,
		Border3D,
		Flat,
		ThinFlat
	}
}
