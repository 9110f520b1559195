/*
 * Builds a wizard dialog whose selected page drives its buttons. UpdateButtons sets Back, Next and
 * OK from WizardPages.SelectedIndex, once on Load and again on each SelectedIndexChanged. Back and
 * Next only change SelectedIndex, so the buttons follow through that event. OK's Enabled mirrors
 * Next's through EnabledChanged.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// A wizard form: a title panel (product logo, page title, wizard logo) above the pages of
	/// <see cref="WizardPages"/>, and a lower panel with Back, Next, OK and Cancel. Back and Next
	/// move between the pages; on the last page OK (Finish) takes Next's place, enabled as Next is.
	/// OK closes the form with DialogResult.OK, Cancel with DialogResult.Cancel.
	/// </summary>
	public class Wizard : Form
	{
		/// <summary>
		/// Public, so callers and derived forms can add pages to WizardPages, set the logos and
		/// PageTitle text, and enable or disable NextButton.
		/// </summary>
		public Panel TitlePanel;
		public PictureBox ProductLogo;
		public Label PageTitle;
		public PictureBox WizardLogo;
		public Label Separator;
		public TabControl WizardPages;
		public Label EtchedLine;
		public Panel LowerPanel;
		public Button BackButton;
		public Button NextButton;
		public Button OKBtn;
		public Button CancelBtn;

		public Wizard()
		{
			TitlePanel = new Panel();
			ProductLogo = new PictureBox();
			PageTitle = new Label();
			WizardLogo = new PictureBox();
			Separator = new Label();
			WizardPages = new TabControl();
			EtchedLine = new Label();
			LowerPanel = new Panel();
			BackButton = new Button();
			NextButton = new Button();
			OKBtn = new Button();
			CancelBtn = new Button();

			ProductLogo.Dock = DockStyle.Left;
			ProductLogo.Width = 40;
			ProductLogo.SizeMode = PictureBoxSizeMode.CenterImage;
			WizardLogo.Dock = DockStyle.Right;
			WizardLogo.Width = 40;
			WizardLogo.SizeMode = PictureBoxSizeMode.CenterImage;
			PageTitle.Dock = DockStyle.Fill;
			PageTitle.TextAlign = ContentAlignment.MiddleLeft;
			PageTitle.Font = new Font(Font.FontFamily, 12f, FontStyle.Bold);
			// Docking runs from the last-added control back, so ProductLogo takes the left and
			// WizardLogo the right. PageTitle, added first, fills the rest.
			TitlePanel.Controls.Add(PageTitle);
			TitlePanel.Controls.Add(WizardLogo);
			TitlePanel.Controls.Add(ProductLogo);
			TitlePanel.Dock = DockStyle.Top;
			TitlePanel.Height = 48;
			TitlePanel.BackColor = SystemColors.Window;
			Separator.Dock = DockStyle.Top;
			Separator.Height = 2;
			Separator.BorderStyle = BorderStyle.Fixed3D;
			WizardPages.Dock = DockStyle.Fill;
			WizardPages.SelectedIndexChanged += new EventHandler(WizardPages_SelectedIndexChanged);
			EtchedLine.Dock = DockStyle.Bottom;
			EtchedLine.Height = 2;
			EtchedLine.BorderStyle = BorderStyle.Fixed3D;

			BackButton.Text = "< &Back";
			NextButton.Text = "&Next >";
			OKBtn.Text = "&Finish";
			CancelBtn.Text = "Cancel";
			LowerPanel.Size = new Size(576, 40);
			Button[] buttons = { BackButton, NextButton, OKBtn, CancelBtn };
			// Next and OK share left 400 because UpdateButtons shows only one of them. With
			// 80-pixel buttons the gaps are 8, and Cancel ends at 568, 8 short of the 576 width
			// that the right anchor keeps.
			int[] lefts = { 312, 400, 400, 488 };
			for (int i = 0; i < buttons.Length; i++)
			{
				buttons[i].Bounds = new Rectangle(lefts[i], 8, 80, 23);
				buttons[i].Anchor = AnchorStyles.Top | AnchorStyles.Right;
			}
			LowerPanel.Controls.AddRange(buttons);
			LowerPanel.Dock = DockStyle.Bottom;
			BackButton.Click += new EventHandler(BackButton_Click);
			NextButton.Click += new EventHandler(NextButton_Click);
			// Disabling Next on a page therefore also disables Finish when it takes Next's place.
			NextButton.EnabledChanged += delegate { OKBtn.Enabled = NextButton.Enabled; };
			OKBtn.DialogResult = DialogResult.OK;
			CancelBtn.DialogResult = DialogResult.Cancel;
			CancelButton = CancelBtn;

			// Docking again runs in reverse order: LowerPanel docks at the bottom with EtchedLine
			// above it, TitlePanel at the top with Separator below it, and WizardPages fills the
			// middle.
			Controls.Add(WizardPages);
			Controls.Add(Separator);
			Controls.Add(TitlePanel);
			Controls.Add(EtchedLine);
			Controls.Add(LowerPanel);
			ClientSize = new Size(576, 486);
			StartPosition = FormStartPosition.CenterParent;
			ShowInTaskbar = false;
		}

		protected override void OnLoad(EventArgs e)
		{
			UpdateButtons();
			base.OnLoad(e);
		}

		private void UpdateButtons()
		{
			// With no pages, SelectedIndex is -1 and TabCount - 1 is -1, so OK shows and Back is
			// off. With three pages, index 2 is the last one.
			bool last = WizardPages.SelectedIndex >= WizardPages.TabCount - 1;
			BackButton.Enabled = WizardPages.SelectedIndex > 0;
			NextButton.Visible = !last;
			OKBtn.Visible = last;
		}

		private void WizardPages_SelectedIndexChanged(object sender, EventArgs e)
		{
			UpdateButtons();
		}

		private void BackButton_Click(object sender, EventArgs e)
		{
			if (WizardPages.SelectedIndex > 0)
				WizardPages.SelectedIndex--;
		}

		private void NextButton_Click(object sender, EventArgs e)
		{
			if (WizardPages.SelectedIndex < WizardPages.TabCount - 1)
				WizardPages.SelectedIndex++;
		}
	}
}
