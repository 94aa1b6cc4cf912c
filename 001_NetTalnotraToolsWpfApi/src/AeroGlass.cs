using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;

namespace Net.Talnotra.Tools.Wpf.Api
{

	public class AeroGlass
	{

		#region "構造体"

		/// <summary>
		/// Field order must match the native MARGINS layout (left, right, top, bottom), so the
		/// fields must not be reordered.
		/// </summary>
		public struct Margins
		{
			public int cxLeftWidth;
			public int cxRightWidth;
			public int cyTopHeight;
			public int cyBottomHeight;

			public Margins(int left, int right, int top, int bottom)
			{
				cxLeftWidth = left;
				cxRightWidth = right;
				cyTopHeight = top;
				cyBottomHeight = bottom;
			}

			public Margins(double left, double right, double top, double bottom)
			{
				// Fractions are dropped toward zero, so 10.7 becomes 10 and -2.5 becomes -2;
				// values outside the int range throw OverflowException.
				cxLeftWidth = checked((int)Math.Truncate(left));
				cxRightWidth = checked((int)Math.Truncate(right));
				cyTopHeight = checked((int)Math.Truncate(top));
				cyBottomHeight = checked((int)Math.Truncate(bottom));
			}

			/// <summary>
			/// A value of -1 on every side extends the glass over the whole client area.
			/// </summary>
			public Margins(int allMargins) : this(allMargins, allMargins, allMargins, allMargins)
			{
			}
		}

		// ブラーウィンドウ 効果の適応
		private struct DWM_BLURBEHIND
		{
			public int dwFlags;
			public bool fEnable;
			public IntPtr hRgnBlur;
			public bool fTransitionOnMaximized;
		}

		#endregion

		#region "DLL関数/定数"
		private const int WM_DWMCOMPOSITIONCHANGED = 798;
		private const int WM_DWMNCRENDERINGCHANGED = 799;

		/// <summary>
		/// Each returns its HRESULT as it is; a failure is not thrown by the marshaler, so the
		/// caller checks the result.
		/// </summary>
		[DllImport("DwmApi.dll")]
		private static extern int DwmIsCompositionEnabled(ref bool enabled);

		[DllImport("DwmApi.dll")]
		private static extern int DwmExtendFrameIntoClientArea(IntPtr hwnd, ref Margins pMarInset);

		[DllImport("DwmApi.dll")]
		private static extern int DwmEnableBlurBehindWindow(IntPtr hWnd, ref DWM_BLURBEHIND pBlurBehind);

		#endregion

		#region "コンストラクタ"

		public AeroGlass()
		{
		}

		#endregion

		#region "コマンド"

		// Aero glass の有効 / 無効を取得
		public static bool IsAeroEnabled()
		{
			bool enabled = false;
			try {
				// Major version 6 is Vista; earlier systems have no DwmApi.dll, so the call is
				// skipped.
				if (Environment.OSVersion.Version.Major < 6) {
					return false;
				}
				// Vista より前は無効
				DwmIsCompositionEnabled(ref enabled);
				return enabled;
			}
			// Aero Glass サポートしていない
			catch (Exception) {
				return false;
			}
		}
		// DWM API を使用しているので、 Vista or Windows7 の場合のみ動作する
		// Apply Aero Glass
		public static void ApllyAeroGrass(Window window, Margins margin)
		{
			// Windows Vista 以前の場合は Aero Grass を使用しない (DwmAPI が使えないため)
			if (!IsAeroEnabled()) {
				return;
			}

			try {
				IntPtr handle = new WindowInteropHelper(window).Handle;
				// The window must already have its handle, for example after SourceInitialized;
				// otherwise the handle is zero and src is null.
				HwndSource src = HwndSource.FromHwnd(handle);

				// 背景色を透明にする
				window.Background = Brushes.Transparent;
				// Glass only shows through where both the WPF background and the composition
				// target background are fully transparent.
				src.CompositionTarget.BackgroundColor = Color.FromArgb(0, 0, 0, 0);

				// DWAPI の呼出
				int result = DwmExtendFrameIntoClientArea(handle, ref margin);
				if (result != 0) {
					Marshal.ThrowExceptionForHR(result);
				}
			} catch (DllNotFoundException) {
				// DLL 未発見
				window.Background = Brushes.White;
			}
		}

		#endregion

	}
	// End Class

}
