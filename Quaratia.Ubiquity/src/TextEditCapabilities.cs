/*
 * Flags describing which formatting and editing operations a text editor supports. Each single
 * capability is its own bit, so a set of them is built with bitwise OR and tested with AND; for
 * example, Bold | Italic is 12, and (caps & Bold) != 0 asks whether bold is supported.
 */
using System;

namespace Quaratia.Ubiquity
{
	[System.Flags]
	public enum TextEditCapabilities
	{
		None					= 0,
		FontFamily				= 1,
		FontSize				= 2,
		Bold					= 4,
		Italic					= 8,
		Underline				= 16,
		BulletedList			= 32,
		NumberedList			= 64,
		FontColor				= 128,
		FillColor				= 256,
		HorizontalAlignLeft		= 512,
		HorizontalAlignCenter	= 1024,
		HorizontalAlignRight	= 2048,
		VerticalAlignTop		= 4096,
		VerticalAlignMiddle		= 8192,
		VerticalAlignBottom		= 16384,
		/// <summary>
		/// Combines the three horizontal alignment bits, 512 + 1024 + 2048 = 3584, so one value can
		/// enable or test them all.
		/// </summary>
		AllHorizontalAlign		= HorizontalAlignLeft | HorizontalAlignCenter | HorizontalAlignRight,
		AllVerticalAlign		= VerticalAlignTop | VerticalAlignMiddle | VerticalAlignBottom,
		BorderColor				= 32768,
		BorderWidth				= 65536,
		Editable				= 131072,
		/// <summary>
		/// Sets the low twenty bits, which include every named flag up to Editable at bit 17.
		/// </summary>
		All						= 0xFFFFF
	}
}
