using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// A push button that shows its image to the left of its text.
	/// </summary>
	public class XPButton : Button
	{
		public XPButton()
		{
			TextImageRelation = TextImageRelation.ImageBeforeText;
		}
	}
}
