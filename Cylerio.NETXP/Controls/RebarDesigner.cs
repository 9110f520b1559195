/*
 * Reports a Rebar's Bands as the designer's associated components; any other control gets the base
 * designer's list.
 */
using System.Windows.Forms.Design;
using System.Drawing.Design;
using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	internal class RebarDesigner : ControlDesigner
	{
		public override System.Collections.ICollection AssociatedComponents
		{
			get
			{
				if (this.Control is Rebar)
				{
					return ((Rebar)this.Control).Bands;
				}
				return base.AssociatedComponents;
			}
		}
	}
}
