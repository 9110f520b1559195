using System;

namespace Cylerio.NETXP.Wrappers
{
	/// <summary>
	/// Visual styles (uxtheme) state.
	/// </summary>
	public class UXTheme
	{
		/// <summary>
		/// Whether visual styles are on for this program; false where uxtheme cannot be had.
		/// </summary>
		public static bool IsThemed
		{
			get
			{
				try
				{
					return Win32.IsThemeActive() && Win32.IsAppThemed();
				}
				catch (DllNotFoundException)
				{
					return false;
				}
			}
		}
	}
}
