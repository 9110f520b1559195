/*
 * Holds two shared colour sets as public mutable fields. Both instances start from the same
 * initializers, and the static constructor then overrides five Classic fields, so Classic keeps
 * Dynamic's rebar, gripper and hover-start colours. Changing a field of either instance changes it
 * for every reader.
 */
using System.Drawing;

namespace Cylerio.NETXP.Utility
{
	/// <summary>
	/// The colours of the Office looks: <see cref="Dynamic"/> for Office 2003, <see cref="Classic"/>
	/// for Office XP.
	/// </summary>
	public class ColorTable
	{
		/// <summary>
		/// readonly fixes which instance each name refers to, not its colours.
		/// </summary>
		public static readonly ColorTable Dynamic = new ColorTable();
		public static readonly ColorTable Classic = new ColorTable();

		public Color RebarGradientStart = Color.FromArgb(158, 190, 245);
		public Color RebarGradientEnd = Color.FromArgb(196, 218, 250);
		public Color ToolbarGradientStart = Color.FromArgb(221, 236, 254);
		public Color ToolbarGradientEnd = Color.FromArgb(129, 169, 226);
		public Color ToolbarBottom = Color.FromArgb(59, 97, 156);
		public Color GripperLight = Color.White;
		public Color GripperDark = Color.FromArgb(39, 65, 118);
		public Color Separator = Color.FromArgb(106, 140, 203);
		public Color ToolbarButtonBorder = Color.FromArgb(0, 0, 128);
		public Color ToolbarButtonHoverGradientStart = Color.FromArgb(255, 255, 222);
		public Color ToolbarButtonHoverGradientEnd = Color.FromArgb(255, 203, 136);
		public Color ToolbarButtonPressedGradientStart = Color.FromArgb(254, 128, 62);
		public Color ToolbarButtonPressedGradientEnd = Color.FromArgb(255, 223, 154);

		/// <summary>
		/// Static field initializers run before this body, so Classic already exists and holds the
		/// shared defaults when these lines replace them.
		/// </summary>
		static ColorTable()
		{
			Classic.ToolbarBottom = Color.FromArgb(239, 237, 222);
			Classic.Separator = SystemColors.ControlDark;
			Classic.ToolbarButtonBorder = SystemColors.Highlight;
			Classic.ToolbarButtonHoverGradientEnd = Color.FromArgb(182, 189, 210);
			Classic.ToolbarButtonPressedGradientEnd = Color.FromArgb(133, 146, 181);
		}
	}
}
