/*
 * Three interchangeable IRebarRenderer implementations paint a rebar strip, each band's
 * background, band grippers and overflow chevrons, and report a border flag, a style flag and a
 * button colour pair. WindowsDefault draws the themed strip through Win32 theme calls and
 * otherwise uses ControlPaint and system colours. Office2003 uses gradients from
 * ColorTable.Dynamic, and OfficeXP uses flat ColorTable.Classic fills. Each DrawChevron paints any
 * hot or pressed face first and then the glyph over it. The classes keep no fields, so one
 * instance can serve any number of paints.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using Cylerio.NETXP.Wrappers;
using Cylerio.NETXP.Utility;

namespace Cylerio.NETXP.Controls
{
	public class RebarRenderers
	{
		public RebarRenderers()
		{
		}

		/// <summary>
		/// Reports band borders and XP styles on, leaves band backgrounds unpainted, and draws the
		/// strip only when a theme is active.
		/// </summary>
		public class WindowsDefault : IRebarRenderer
		{
			public bool GetBandBorders()
			{
				return true;
			}

			public void DrawBandBackground(RebarBand band, Graphics g, Rectangle rect, bool vertical)
			{
				// do nothing
			}

			public void DrawBackgroundBitmap(Graphics g, Rectangle rect)
			{
				if (UXTheme.IsThemed)
				{
					// GetHdc locks the Graphics against GDI+ drawing until ReleaseHdc, so the
					// theme calls must sit between the two and the release must come last.
					IntPtr hdc = g.GetHdc();
					// The theme is opened without a window handle and is closed right after the
					// single draw.
					IntPtr theme = Win32.OpenThemeData(IntPtr.Zero, "REBAR");
					// The bounds take rect's size from 0,0 and ignore its location, and the same
					// rectangle is passed as the clip.
					Win32.RECT bounds = new Win32.RECT();
					bounds.top = 0; bounds.bottom = rect.Height;
					bounds.left = 0; bounds.right = rect.Width;

					Win32.DrawThemeBackground(theme, hdc, 0, 0, ref bounds, ref bounds);
					Win32.CloseThemeData(theme);
					g.ReleaseHdc(hdc);
				}
			}

			public void DrawGripper(Graphics g, Rectangle gripRect, bool vertical)
			{
				if (!vertical)
				{
					// Draws lines every second pixel, inset 3 px from each edge; e.g. Top 0,
					// Bottom 20 gives rows 3, 5, ..., 15, which is seven lines. The vertical
					// branch does the same along X.
					for (int i = gripRect.Top + 3; i < gripRect.Bottom - 3; i += 2)
					{
						g.DrawLine(SystemPens.ControlDark, gripRect.Left+3, i, gripRect.Right-3, i);
					}
				}
				else
				{
					for (int i = gripRect.Left + 3; i < gripRect.Right - 3; i += 2)
					{
						g.DrawLine(SystemPens.ControlDark, i, gripRect.Top+3, i, gripRect.Bottom-3);
					}
				}
			}

			/// <summary>
			/// Draws two marks 4 px apart. Each mark is two 2 px diagonals meeting at a point, and
			/// each diagonal is drawn twice one pixel apart for thickness. The result is &gt;&gt;
			/// in an 8x5 box when horizontal and a down-pointing pair in a 5x8 box when vertical.
			/// offset is a struct copy, so shifting it leaves the caller's point unchanged.
			/// </summary>
			void DrawChevronGlyph(Graphics g, Point offset, Color color, bool vertical)
			{
				Pen pen = new Pen(color);

				if (!vertical)
				{
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X, offset.Y + 4, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X+1, offset.Y, offset.X + 1 +2, offset.Y + 2);
					g.DrawLine(pen, offset.X+1, offset.Y + 4, offset.X + 1 + 2, offset.Y + 2);

					offset.X += 4;
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X, offset.Y + 4, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X + 1, offset.Y, offset.X + 1 + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X + 1, offset.Y + 4, offset.X + 1 + 2, offset.Y + 2);
				}
				else
				{
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X+4, offset.Y, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X, offset.Y+1, offset.X + 2, offset.Y + 1 + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y+1, offset.X + 2, offset.Y + 1 + 2);

					offset.Y += 4;
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X, offset.Y + 1, offset.X + 2, offset.Y + 1 + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y + 1, offset.X + 2, offset.Y + 1 + 2);
				}
			}

			/// <summary>
			/// HotLight draws a raised face and Selected draws a pushed one; with both flags set,
			/// the pushed face covers the raised one. The glyph always goes on top.
			/// </summary>
			public void DrawChevron(Graphics g, Rectangle chevRect, DrawItemState itemState, bool vertical)
			{
				if ((itemState & DrawItemState.HotLight) != 0)
					ControlPaint.DrawButton(g, chevRect, ButtonState.Normal);
				if ((itemState & DrawItemState.Selected) != 0)
					ControlPaint.DrawButton(g, chevRect, ButtonState.Pushed);

				if (!vertical)
				{
					Point offset = new Point(chevRect.Left + 4, chevRect.Top + 4);
					DrawChevronGlyph(g, offset, SystemColors.ControlText, vertical);
				}
				else
				{
					// Centres the vertical glyph. Its 5 px wide marks peak at offset.X+2, so Left
					// 0, Width 12 gives offset.X 4 and puts the peak on the midline at 6.
					Point offset = new Point(chevRect.Left + chevRect.Width / 2 - 2, chevRect.Top + 4);
					DrawChevronGlyph(g, offset, SystemColors.ControlText, vertical);

				}
			}

			/// <summary>
			/// All three renderers return this same system colour pair.
			/// </summary>
			public void GetColorScheme(out System.Drawing.Color btnHighlight, out System.Drawing.Color btnShadow)
			{
				btnHighlight = SystemColors.ControlLightLight;
				btnShadow = SystemColors.ControlDark;
			}

			public bool UsesXPStyles()
			{
				return true;
			}
		} // end WindowsDefault

		/// <summary>
		/// Reports band borders and XP styles off, and draws band panels only behind toolbar-style
		/// command bars.
		/// </summary>
		public class Office2003 : IRebarRenderer
		{
			
			public void DrawBackgroundBitmap(Graphics g, Rectangle rect)
			{
				// LinearGradientBrush throws on zero width or height, as in DrawBandBackground.
				if (rect.Width <= 0 || rect.Height <= 0) return;

				// The gradient runs left to right (angle 0) and is anchored at 0,0 with rect's
				// size, so rect's location is ignored, as in WindowsDefault.
				LinearGradientBrush brush = new LinearGradientBrush(new Rectangle(0,0,rect.Width,rect.Height),
					ColorTable.Dynamic.RebarGradientStart,
					ColorTable.Dynamic.RebarGradientEnd,
					0,
					false);
				g.FillRectangle(brush, 0, 0, rect.Width, rect.Height);
				brush.Dispose();
			}

			public void DrawBandBackground(RebarBand band, Graphics g, Rectangle rect, bool vertical)
			{
				// Non-toolbar bands and empty rectangles are left unpainted; the size check keeps
				// LinearGradientBrush from throwing.
				if (band.Child is CommandBar && (band.Child as CommandBar).Style == CommandBarStyle.ToolBar &&
					rect.Width > 0 && rect.Height > 0)
				{
					// Angle 90 runs the gradient top to bottom for a horizontal band, and angle 0
					// runs it left to right for a vertical one.
					LinearGradientBrush brush = new LinearGradientBrush(rect,
						ColorTable.Dynamic.ToolbarGradientStart,
						ColorTable.Dynamic.ToolbarGradientEnd,
						vertical ? 0 : 90, false);

					int round = 2;
					// Builds a clockwise outline with corner arcs inside 4x4 squares. It goes up
					// the left edge, then through arcs starting at 180, 270, 0 and 90 degrees at
					// the top-left, top-right, bottom-right and bottom-left, joined by the edges.
					// The far-side arcs sit at Right-5 and Bottom-5; e.g. Right 100 puts the
					// top-right square at x 95 to 99.
					GraphicsPath path = new GraphicsPath();

					path.AddLine(rect.Left, rect.Bottom - round * 2 - 1, rect.Left, rect.Top + round);
					path.AddArc(rect.Left, rect.Top, round * 2, round * 2, 180, 90);
					path.AddLine(rect.Left + round, rect.Top, rect.Right - round * 2 - 1, rect.Top);
					path.AddArc(rect.Right - round * 2 - 1, rect.Top, round * 2, round * 2, 270, 90);
					path.AddLine(rect.Right, rect.Top + round, rect.Right, rect.Bottom - round * 2 - 1);
					path.AddArc(rect.Right - round * 2 - 1, rect.Bottom - round * 2 - 1, round * 2, round * 2, 0, 90);
					path.AddLine(rect.Right - round * 2 - 1, rect.Bottom, rect.Left + round, rect.Bottom);
					path.AddArc(rect.Left, rect.Bottom - round * 2 - 1, round * 2, round * 2, 90, 90);

					g.FillPath(brush, path);
					brush.Dispose();
					path.Dispose();

					// Follows the command bar's own Vertical property, not the vertical argument.
					// It draws edge lines in ToolbarBottom (bottom or right) and
					// ToolbarGradientStart (top or left), inset 3 px at the start and 4 px at the
					// end to clear the rounded corners.
					if (!(band.Child as CommandBar).Vertical)
					{
						using (Pen pen = new Pen(ColorTable.Dynamic.ToolbarBottom)) g.DrawLine(pen,
							rect.Left + 3, rect.Bottom - 1,
							rect.Right - 4, rect.Bottom - 1);

						using (Pen pen = new Pen(ColorTable.Dynamic.ToolbarGradientStart)) g.DrawLine(pen,
							rect.Left + 3, rect.Top,
							rect.Right - 4, rect.Top);
					}
					else
					{
						using (Pen pen = new Pen(ColorTable.Dynamic.ToolbarBottom)) g.DrawLine(pen,
							rect.Right - 1, rect.Top + 3,
							rect.Right - 1, rect.Bottom - 4);

						using (Pen pen = new Pen(ColorTable.Dynamic.ToolbarGradientStart)) g.DrawLine(pen,
							rect.Left, rect.Top + 3,
							rect.Left, rect.Bottom - 4);
					}
				}
			}

			/// <summary>
			/// Draws dots every 4 px, inset 6 px at the ends (5 px when vertical). Each dot is a
			/// GripperLight square at +1,+1 overdrawn by a GripperDark square, which leaves a light
			/// edge below and to the right. E.g. Top 0, Bottom 30 gives dots at 6, 10, 14, 18 and
			/// 22.
			/// </summary>
			public void DrawGripper(Graphics g, Rectangle gripRect, bool vertical)
			{
				if (!vertical)
				{
					for (int i = gripRect.Top + 6; i < gripRect.Bottom - 6; i += 4)
					{
						using (SolidBrush dot = new SolidBrush(ColorTable.Dynamic.GripperLight)) g.FillRectangle(dot,
							gripRect.Left + 5, i + 1, 2, 2);
						using (SolidBrush dot = new SolidBrush(ColorTable.Dynamic.GripperDark)) g.FillRectangle(dot,
							gripRect.Left + 4, i, 2, 2);
					}
				}
				else
				{
					for (int i = gripRect.Left + 5; i < gripRect.Right - 5; i += 4)
					{
						using (SolidBrush dot = new SolidBrush(ColorTable.Dynamic.GripperLight)) g.FillRectangle(dot,
							i + 1, gripRect.Top + 5, 2, 2);
						using (SolidBrush dot = new SolidBrush(ColorTable.Dynamic.GripperDark)) g.FillRectangle(dot,
							i, gripRect.Top + 4, 2, 2);
					}
				}
			}

			/// <summary>
			/// Identical to WindowsDefault's glyph; each renderer draws only from its own private
			/// copy.
			/// </summary>
			void DrawChevronGlyph(Graphics g, Point offset, Color color, bool vertical)
			{
				Pen pen = new Pen(color);

				if (!vertical)
				{
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X, offset.Y + 4, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X + 1, offset.Y, offset.X + 1 + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X + 1, offset.Y + 4, offset.X + 1 + 2, offset.Y + 2);

					offset.X += 4;
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X, offset.Y + 4, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X + 1, offset.Y, offset.X + 1 + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X + 1, offset.Y + 4, offset.X + 1 + 2, offset.Y + 2);
				}
				else
				{
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X, offset.Y + 1, offset.X + 2, offset.Y + 1 + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y + 1, offset.X + 2, offset.Y + 1 + 2);

					offset.Y += 4;
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X, offset.Y + 1, offset.X + 2, offset.Y + 1 + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y + 1, offset.X + 2, offset.Y + 1 + 2);
				}
			}

			public void DrawChevron(Graphics g, Rectangle chevRect, DrawItemState itemState, bool vertical)
			{
				Rectangle r = chevRect;

				// Hot and pressed faces get top-to-bottom gradients and a ToolbarButtonBorder
				// frame. The frame is one pixel smaller than the face because DrawRectangle covers
				// one pixel more than its size. With both flags set, the pressed face is painted
				// last.
				if ((itemState & DrawItemState.HotLight) != 0)
				{
					LinearGradientBrush brush = new LinearGradientBrush(r,
						ColorTable.Dynamic.ToolbarButtonHoverGradientStart, 
						ColorTable.Dynamic.ToolbarButtonHoverGradientEnd, 90, false);

					g.FillRectangle(brush, r.Left, r.Top, r.Right - r.Left, r.Bottom -r.Top);
				
					g.DrawRectangle(new Pen(ColorTable.Dynamic.ToolbarButtonBorder),
						r.Left, r.Top, r.Right - r.Left - 1, r.Bottom - r.Top - 1);
				}

				if ((itemState & DrawItemState.Selected) != 0)
				{
					LinearGradientBrush brush = new LinearGradientBrush(r,
						ColorTable.Dynamic.ToolbarButtonPressedGradientStart, 
						ColorTable.Dynamic.ToolbarButtonPressedGradientEnd, 90, false);

					g.FillRectangle(brush, r.Left, r.Top, r.Right - r.Left, r.Bottom -r.Top);
				
					g.DrawRectangle(new Pen(ColorTable.Dynamic.ToolbarButtonBorder),
						r.Left, r.Top, r.Right - r.Left - 1, r.Bottom - r.Top - 1);
				}

				if (!vertical)
				{
					Point offset = new Point(chevRect.Left + 4, chevRect.Top + 4);
					DrawChevronGlyph(g, offset, SystemColors.ControlText, vertical);
				}
				else
				{
					Point offset = new Point(chevRect.Left + chevRect.Width / 2 - 2, chevRect.Top + 4);
					DrawChevronGlyph(g, offset, SystemColors.ControlText, vertical);

				}
			}

			public void GetColorScheme(out System.Drawing.Color btnHighlight, out System.Drawing.Color btnShadow)
			{
				btnHighlight = SystemColors.ControlLightLight;
				btnShadow = SystemColors.ControlDark;
			}

			public bool GetBandBorders()
			{
				return false;
			}

			public bool UsesXPStyles()
			{
				return false;
			}
		}

		/// <summary>
		/// Flat renderer that draws a solid Control strip, solid ToolbarBottom panels behind
		/// toolbar-style command bars and dashed grippers, and reports borders and XP styles off.
		/// </summary>
		public class OfficeXP : IRebarRenderer
		{
			public void DrawBackgroundBitmap(Graphics g, Rectangle rect)
			{
				// Unlike the other two renderers, this fills rect at its own location rather than
				// from 0,0.
				g.FillRectangle(SystemBrushes.Control, rect);
			}

			public void DrawBandBackground(RebarBand band, Graphics g, Rectangle rect, bool vertical)
			{
				if (band.Child is CommandBar && (band.Child as CommandBar).Style == CommandBarStyle.ToolBar)
				{
					g.FillRectangle(new SolidBrush(ColorTable.Classic.ToolbarBottom), rect);
				}
			}

			/// <summary>
			/// Draws 3 px Separator dashes from Left+3 to Left+5 every 2 px, inset 6 px top and
			/// bottom; e.g. Top 0, Bottom 20 gives rows 6, 8, 10 and 12. Vertical mode draws ticks
			/// along the top instead, inset 5 px.
			/// </summary>
			public void DrawGripper(Graphics g, Rectangle gripRect, bool vertical)
			{
				if (!vertical)
				{
					for (int i = gripRect.Top + 6; i < gripRect.Bottom - 6; i += 2)
					{
						g.DrawLine(new Pen(ColorTable.Classic.Separator),
							gripRect.Left + 3, i, gripRect.Left + 5, i);
					}
				}
				else
				{
					for (int i = gripRect.Left + 5; i < gripRect.Right - 5; i += 2)
					{
						g.DrawLine(new Pen(ColorTable.Classic.Separator),
							i, gripRect.Top + 3, i, gripRect.Top + 5);
					}
				}
			}

			void DrawChevronGlyph(Graphics g, Point offset, Color color, bool vertical)
			{
				Pen pen = new Pen(color);

				if (!vertical)
				{
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X, offset.Y + 4, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X + 1, offset.Y, offset.X + 1 + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X + 1, offset.Y + 4, offset.X + 1 + 2, offset.Y + 2);

					offset.X += 4;
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X, offset.Y + 4, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X + 1, offset.Y, offset.X + 1 + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X + 1, offset.Y + 4, offset.X + 1 + 2, offset.Y + 2);
				}
				else
				{
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X, offset.Y + 1, offset.X + 2, offset.Y + 1 + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y + 1, offset.X + 2, offset.Y + 1 + 2);

					offset.Y += 4;
					g.DrawLine(pen, offset.X, offset.Y, offset.X + 2, offset.Y + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y, offset.X + 2, offset.Y + 2);

					g.DrawLine(pen, offset.X, offset.Y + 1, offset.X + 2, offset.Y + 1 + 2);
					g.DrawLine(pen, offset.X + 4, offset.Y + 1, offset.X + 2, offset.Y + 1 + 2);
				}
			}

			public void DrawChevron(Graphics g, Rectangle chevRect, DrawItemState itemState, bool vertical)
			{
				Rectangle r = chevRect;

				// Hot and pressed faces are filled with the end colour of each gradient pair and
				// framed as in Office2003; Selected paints over HotLight.
				if ((itemState & DrawItemState.HotLight) != 0)
				{
					SolidBrush brush = new SolidBrush(ColorTable.Classic.ToolbarButtonHoverGradientEnd);

					g.FillRectangle(brush, r.Left, r.Top, r.Right - r.Left, r.Bottom -r.Top);
				
					g.DrawRectangle(new Pen(ColorTable.Classic.ToolbarButtonBorder),
						r.Left, r.Top, r.Right - r.Left - 1, r.Bottom - r.Top - 1);
				}

				if ((itemState & DrawItemState.Selected) != 0)
				{
					SolidBrush brush = new SolidBrush(ColorTable.Classic.ToolbarButtonPressedGradientEnd);

					g.FillRectangle(brush, r.Left, r.Top, r.Right - r.Left, r.Bottom -r.Top);
				
					g.DrawRectangle(new Pen(ColorTable.Classic.ToolbarButtonBorder),
						r.Left, r.Top, r.Right - r.Left - 1, r.Bottom - r.Top - 1);
				}

				if (!vertical)
				{
					Point offset = new Point(chevRect.Left + 4, chevRect.Top + 4);
					DrawChevronGlyph(g, offset, SystemColors.ControlText, vertical);
				}
				else
				{
					Point offset = new Point(chevRect.Left + chevRect.Width / 2 - 2, chevRect.Top + 4);
					DrawChevronGlyph(g, offset, SystemColors.ControlText, vertical);

				}
			}

			public void GetColorScheme(out System.Drawing.Color btnHighlight, out System.Drawing.Color btnShadow)
			{
				btnHighlight = SystemColors.ControlLightLight;
				btnShadow = SystemColors.ControlDark;
			}

			public bool GetBandBorders()
			{
				return false;
			}

			public bool UsesXPStyles()
			{
				return false;
			}
		}
	}
}
