using Quaratia.Win32Wrapper;

namespace Quaratia.Ubiquity.Client.Common {
	/// <summary>
	/// ClearType
	/// </summary>
	public class ClearType {
		private ClearType() {
		}

		/// <summary>
		/// 平滑字体是否可用
		/// </summary>
		public static bool IsEnabled {
			get {
				int d = 0;

				User32.SystemParametersInfo(0x200Au /* SPI_GETFONTSMOOTHINGTYPE */, 0u, ref d, 0u);

				// Only ClearType counts; grayscale smoothing reads as disabled.
				return d == 2;  // FE_FONTSMOOTHINGCLEARTYPE
			}
		}

		/// <summary>
		/// 失能平滑字显示
		/// </summary>
		public static void DisableAllSmoothing() {
			int d = 0;

			// uiParam 0 turns smoothing off; flags 3 save and broadcast the change.
			User32.SystemParametersInfo(
				/*spi=*/0x4Bu /* SPI_SETFONTSMOOTHING */,
				/*uiParam=*/0u,
				/*pvParam=*/ref d,
				/*fWinIni=*/3u /* SPIF_UPDATEINIFILE | SPIF_SENDCHANGE */
			);
		}

		/// <summary>
		/// 允许平滑字显示
		/// </summary>
		public static void EnableAllSmoothing() {
			// uiParam 1 turns smoothing on; d exists only because the wrapper takes it by ref.
			int d = 2;  // catch the parameters due to 'ref' keyword requirement

			User32.SystemParametersInfo(
				/*spi=*/0x4Bu /* SPI_SETFONTSMOOTHING */,
				/*uiParam=*/1u,
				/*pvParam=*/ref d,
				/*fWinIni=*/3u /* SPIF_UPDATEINIFILE | SPIF_SENDCHANGE */
			);
		}
	}
}
