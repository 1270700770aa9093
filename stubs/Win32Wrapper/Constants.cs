// Stand-in for user32 through Quaratia.Win32Wrapper.Constants: window-long indexes, extended
// styles and message parameters, with their Win32 values.
namespace Quaratia.Win32Wrapper.Constants
{
	public class WindowLongConstants
	{
		public const int WindowExtendedStyles = -20; // GWL_EXSTYLE
	}

	public class WindowExtendedStyles
	{
		public const int WS_EX_TRANSPARENT = 0x00000020;
	}

	public class MessageParameters
	{
		public const int TRUE = 1;
	}
}
