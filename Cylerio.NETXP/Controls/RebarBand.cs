using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// A band of a <see cref="Rebar"/>: a child control shown after a gripper.
	/// </summary>
	[ToolboxItem(false), DesignTimeVisible(false)]
	public class RebarBand : Component
	{
		/// <summary>
		/// Notifies that the band has changed.
		/// </summary>
		public event EventHandler Changed;

		private int m_id = -1;
		private Control m_child;

		/// <summary>
		/// The width the child had when it was handed to the band, which the band asks for.
		/// </summary>
		internal int m_width;

		/// <summary>
		/// Gets or sets the band ID; the rebar hands one out to a band that has none (-1).
		/// </summary>
		public int ID
		{
			get { return m_id; }
			set { m_id = value; }
		}

		/// <summary>
		/// Gets or sets the control shown in the band.
		/// </summary>
		public Control Child
		{
			get { return m_child; }
			set
			{
				m_child = value;
				if (value != null) m_width = value.Width;
				if (Changed != null) Changed(this, EventArgs.Empty);
			}
		}
	}
}
