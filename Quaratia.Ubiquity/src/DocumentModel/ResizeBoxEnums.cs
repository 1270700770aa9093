/*
 * Lists the positions of a resize handle, and the flag directions that limit how a handle may
 * move.
 */
using System;


using Quaratia.Ubiquity.DocumentModel.Edit;

namespace Quaratia.Ubiquity.DocumentModel
{
	public enum ResizeBoxPosition
	{
		Free,
		TopLeft,
		Top,
		TopRight,
		Left,
		Right,
		BottomLeft,
		Bottom,
		BottomRight
	}

	/// <summary>
	/// Each value is a separate bit, so directions combine with bitwise OR; for example LeftRight |
	/// UpDown gives 3.
	/// </summary>
	[System.Flags]
	public enum ResizeBoxMovementFreedom
	{
		None		= 0,
		LeftRight	= 1,
		UpDown		= 2,
		UpRight		= 16,
		DownLeft	= 32,
		UpLeft		= 64,
		DownRight	= 128
	}
}
