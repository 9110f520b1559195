/*
 * Declares platform-invoke signatures for theme drawing, file access, memory status and INI-file
 * calls, with the RECT and MEMORYSTATUS layouts they marshal. UXTheme.IsThemed calls IsThemeActive
 * and IsAppThemed and turns a missing uxtheme.dll into false.
 */
using System;
using System.Runtime.InteropServices;

namespace Cylerio.NETXP.Wrappers
{
	/// <summary>
	/// Windows API declarations.
	/// </summary>
	public class Win32
	{
		/// <summary>
		/// Sequential layout keeps the four ints in the order of the native RECT.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct RECT
		{
			public int left;
			public int top;
			public int right;
			public int bottom;
		}

		/// <summary>
		/// CharSet.Unicode passes classList as a UTF-16 string; the returned handle is released
		/// with CloseThemeData.
		/// </summary>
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

		/// <summary>
		/// SetLastError lets Marshal.GetLastWin32Error report why a call failed.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		public static extern IntPtr CreateFile(string fileName, int desiredAccess, int shareMode, IntPtr securityAttributes, int creationDisposition, int flagsAndAttributes, IntPtr templateFile);

		[DllImport("kernel32.dll")]
		public static extern bool SetFilePointerEx(int file, long distanceToMove, int newFilePointer, int moveMethod);

		[DllImport("kernel32.dll")]
		public static extern bool ReadFile(int file, byte[] buffer, int numberOfBytesToRead, ref int numberOfBytesRead, int overlapped);

		[DllImport("kernel32.dll")]
		public static extern bool CloseHandle(IntPtr handle);

		/// <summary>
		/// A class, not a struct, so it passes by reference; [In, Out] on GlobalMemoryStatus copies
		/// the filled fields back.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public class MEMORYSTATUS
		{
			public int dwLength;
			public int dwMemoryLoad;
			public int dwTotalPhys;
			public int dwAvailPhys;
			public int dwTotalPageFile;
			public int dwAvailPageFile;
			public int dwTotalVirtual;
			public int dwAvailVirtual;
		}

		[DllImport("kernel32.dll")]
		public static extern void GlobalMemoryStatus([In, Out] MEMORYSTATUS buffer);

		[DllImport("kernel32.dll", CharSet = CharSet.Auto)]
		public static extern bool WritePrivateProfileString(string section, string key, string value, string fileName);

		/// <summary>
		/// Returns defaultValue when the key is not found.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Auto)]
		public static extern uint GetPrivateProfileInt(string section, string key, int defaultValue, string fileName);
	}
}
