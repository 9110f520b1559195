using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// The kinds of <see cref="CommandBar"/>.
	/// </summary>
	public enum CommandBarStyle
	{
		ToolBar
	}

	/// <summary>
	/// A command bar; a rebar band paints a tool-bar-style one with the renderer's band background.
	/// </summary>
	public class CommandBar : Control
	{
		private CommandBarStyle m_style = CommandBarStyle.ToolBar;
		private bool m_vertical = false;

		public CommandBarStyle Style
		{
			get { return m_style; }
			set { m_style = value; }
		}

		public bool Vertical
		{
			get { return m_vertical; }
			set { m_vertical = value; }
		}
	}
}
