using System;
using System.Runtime.InteropServices;

namespace Cylerio.NETXP.Wrappers
{
	/// <summary>
	/// Windows API declarations.
	/// </summary>
	public class Win32
	{
		[StructLayout(LayoutKind.Sequential)]
		public struct RECT
		{
			public int left;
			public int top;
			public int right;
			public int bottom;
		}

		[DllImport("uxtheme.dll", CharSet = CharSet.Unicode)]
		public static extern IntPtr OpenThemeData(IntPtr hwnd, string classList);

		[DllImport("uxtheme.dll")]
		public static extern int CloseThemeData(IntPtr theme);

		[DllImport("uxtheme.dll")]
		public static extern int DrawThemeBackground(IntPtr theme, IntPtr hdc, int partId, int stateId, ref RECT rect, ref RECT clipRect);

		[DllImport("uxtheme.dll")]
		public static extern bool IsThemeActive();

		[DllImport("uxtheme.dll")]
		public static extern bool IsAppThemed();
	}
}
