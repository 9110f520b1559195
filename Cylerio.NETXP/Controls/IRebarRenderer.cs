using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// A look and feel that paints a <see cref="Rebar"/> (see <see cref="RebarRenderers"/>).
	/// </summary>
	public interface IRebarRenderer
	{
		bool GetBandBorders();
		void DrawBandBackground(RebarBand band, Graphics g, Rectangle rect, bool vertical);
		void DrawBackgroundBitmap(Graphics g, Rectangle rect);
		void DrawGripper(Graphics g, Rectangle gripRect, bool vertical);
		void DrawChevron(Graphics g, Rectangle chevRect, DrawItemState itemState, bool vertical);
		void GetColorScheme(out Color btnHighlight, out Color btnShadow);
		bool UsesXPStyles();
	}
}
