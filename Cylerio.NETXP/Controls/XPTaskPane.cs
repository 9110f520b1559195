using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// The task pane: a scrolling panel that holds <see cref="XPTaskPaneGroup"/> boxes at their
	/// own locations.
	/// </summary>
	public class XPTaskPane : Panel
	{
		public XPTaskPane()
		{
			AutoScroll = true;
			BackColor = Color.FromArgb(123, 162, 231);
		}
	}
}
