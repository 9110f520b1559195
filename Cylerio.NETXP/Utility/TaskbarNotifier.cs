using System;
using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.NETXP.Utility
{
	/// <summary>
	/// A small borderless, always-on-top window that slides up at the bottom right of the
	/// working area, stays, and slides down again, then hides itself.
	/// </summary>
	public class TaskbarNotifier : Form
	{
		private Timer timer;
		private string title, text;
		private int showMs, stayMs, hideMs;
		private DateTime start;

		public TaskbarNotifier()
		{
			FormBorderStyle = FormBorderStyle.None;
			TopMost = true;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.Manual;
			BackColor = Color.FromArgb(214, 223, 247);
			Size = new Size(200, 100);
			timer = new Timer();
			timer.Interval = 15;
			timer.Tick += new EventHandler(timer_Tick);
		}

		protected override bool ShowWithoutActivation
		{
			get { return true; }
		}

		/// <summary>
		/// Shows title and text: the window comes up in showMs, stays stayMs and goes down in
		/// hideMs (milliseconds), then hides.
		/// </summary>
		public void Show(string title, string text, int showMs, int stayMs, int hideMs)
		{
			this.title = title;
			this.text = text;
			this.showMs = showMs;
			this.stayMs = stayMs;
			this.hideMs = hideMs;
			start = DateTime.Now;
			Rectangle area = Screen.PrimaryScreen.WorkingArea;
			Location = new Point(area.Right - Width, area.Bottom);
			Invalidate();
			Show();
			timer.Start();
		}

		private void timer_Tick(object sender, EventArgs e)
		{
			int t = (int)(DateTime.Now - start).TotalMilliseconds;
			int shown;
			if (t < showMs)
				shown = Height * t / showMs;
			else if (t < showMs + stayMs)
				shown = Height;
			else if (t < showMs + stayMs + hideMs)
				shown = Height - Height * (t - showMs - stayMs) / hideMs;
			else
			{
				timer.Stop();
				Hide();
				return;
			}
			Top = Screen.PrimaryScreen.WorkingArea.Bottom - shown;
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			e.Graphics.DrawRectangle(SystemPens.ActiveCaption, 0, 0, Width - 1, Height - 1);
			using (Font bold = new Font(Font, FontStyle.Bold))
				TextRenderer.DrawText(e.Graphics, title, bold, new Rectangle(8, 8, Width - 16, 20), Color.FromArgb(33, 93, 198), TextFormatFlags.EndEllipsis);
			TextRenderer.DrawText(e.Graphics, text, Font, new Rectangle(8, 32, Width - 16, Height - 40), ForeColor, TextFormatFlags.WordBreak);
		}
	}
}
