using System.Windows.Forms;

namespace Cylerio.NETXP.Utility
{
	/// <summary>
	/// The message boxes of the NETXP forms.
	/// </summary>
	public class Msg
	{
		private Msg()
		{
		}

		public static void Notify(IWin32Window owner, string caption, string text)
		{
			MessageBox.Show(owner, text, caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
		}

		/// <summary>
		/// True when the user answers Yes.
		/// </summary>
		public static bool AskIsYes(IWin32Window owner, string caption, string text)
		{
			return MessageBox.Show(owner, text, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes;
		}
	}
}
