/*
 * Defines bit flags for tree list behavior settings. Each member has its own bit, so flags combine
 * with bitwise OR and are tested with AND.
 */
using System;
namespace DevExpress.XtraTreeList {
	[Flags]
	public enum BehaviorOptionsFlags {
		/// <summary>
		/// None is zero, so it clears every behavior bit and cannot be found by an AND test.
		/// </summary>
		None = 0x00, 
		Editable = 0x01,
		MultiSelect = 0x02,
		MoveOnEdit = 0x04,
		PopulateServiceColumns = 0x08,
		DragNodes = 0x10,
		ExpandNodeOnDrag = 0x20,
		ShowToolTips = 0x40,
		ResizeNodes = 0x80,
		AutoSelectAllInEditor = 0x100,
		MouseUpEditorActivation = 0x200,
		AutoNodeHeight = 0x400,
		CanCloneNodesOnDrop = 0x800,
		AutoChangeParent = 0x1000,
		UseTabKey = 0x2000,
		EnterMovesNextColumn = 0x4000,
		AutoMoveRowFocus = 0x8000,
		CloseEditorOnLostFocus = 0x10000,
		KeepSelectedOnClick = 0x20000,
		SmartMouseHover = 0x40000
	}
}
