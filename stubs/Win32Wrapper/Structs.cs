// Stand-in for user32 through Quaratia.Win32Wrapper: the structs that the rich edit messages carry.
// Only the fields that callers use, in the order the Win32 structs have them.
using System;
using System.Runtime.InteropServices;

namespace Quaratia.Win32Wrapper
{
	[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
	public struct CHARFORMAT2
	{
		public short cbSize;
		public int dwMask;
		public int dwEffects;
		public int yHeight;
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
		public string szFaceName;
		public byte bUnderlineType;
	}

	[StructLayout(LayoutKind.Sequential)]
	public struct POINT
	{
		public int x;
		public int y;
	}

	[StructLayout(LayoutKind.Sequential)]
	public struct RECT
	{
		public int left;
		public int top;
		public int right;
		public int bottom;
	}

	[StructLayout(LayoutKind.Sequential)]
	public struct CHARRANGE
	{
		public int cpMin;
		public int cpMax;
	}

	[StructLayout(LayoutKind.Sequential)]
	public struct FORMATRANGE
	{
		public IntPtr hdc;
		public IntPtr hdcTarget;
		public RECT rc;
		public RECT rcPage;
		public CHARRANGE chrg;
	}
}
