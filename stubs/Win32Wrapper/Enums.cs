// Stand-in for user32 through Quaratia.Win32Wrapper: rich edit messages and CHARFORMAT flags,
// with their Win32 values.
namespace Quaratia.Win32Wrapper
{
	public enum EditMessages
	{
		EM_GETCHARFORMAT = 0x043A,
		EM_SETCHARFORMAT = 0x0444,
		EM_SETSCROLLPOS = 0x04DE,
	}

	public enum CharFormatMasks
	{
		Bold = 0x00000001,
		Italic = 0x00000002,
		Underline = 0x00000004,
		UnderlineType = 0x00800000,
		FaceName = 0x20000000,
		Size = unchecked((int)0x80000000),
	}

	public enum CharFormatEffects
	{
		BOLD = 0x0001,
		ITALIC = 0x0002,
		UNDERLINE = 0x0004,
	}
}
