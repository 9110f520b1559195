namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// The Windows Forms property grid under the NETXP name.
	/// </summary>
	public class PropertyGrid : System.Windows.Forms.PropertyGrid
	{
	}
}
