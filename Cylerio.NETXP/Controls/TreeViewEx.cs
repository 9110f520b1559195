using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// The tree view of the NETXP forms.
	/// </summary>
	public class TreeViewEx : TreeView
	{
	}
}
