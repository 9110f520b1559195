using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.NETXP.Utility
{
	/// <summary>
	/// A fixed dialog with OK and Cancel at its lower right, already in its Controls; they close
	/// it with DialogResult.OK and DialogResult.Cancel. Derived forms place them where they need.
	/// </summary>
	public class Dialog : Form
	{
		public Button OKBtn;
		public Button CancelBtn;

		public Dialog()
		{
			OKBtn = new Button();
			CancelBtn = new Button();
			ClientSize = new Size(360, 240);
			OKBtn.Text = "OK";
			OKBtn.Bounds = new Rectangle(184, 208, 80, 23);
			OKBtn.DialogResult = DialogResult.OK;
			CancelBtn.Text = "Cancel";
			CancelBtn.Bounds = new Rectangle(272, 208, 80, 23);
			CancelBtn.DialogResult = DialogResult.Cancel;
			Controls.Add(OKBtn);
			Controls.Add(CancelBtn);
			AcceptButton = OKBtn;
			CancelButton = CancelBtn;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterParent;
		}
	}
}
