using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// One box of a task pane: a 24-pixel header showing <see cref="Image"/> and
	/// <see cref="TitleText"/> above the links. The header is the label named "title", the first
	/// child of the group, so the links added after it start at index 1.
	/// </summary>
	public class XPTaskPaneGroup : Panel
	{
		private Label title;
		private string titleText = "";
		private Image image;
		private bool specialTasks;

		public XPTaskPaneGroup()
		{
			BackColor = Color.FromArgb(214, 223, 247);
			title = new Label();
			title.Name = "title";
			title.Dock = DockStyle.Top;
			title.Height = 24;
			title.Paint += new PaintEventHandler(title_Paint);
			Controls.Add(title);
		}

		/// <summary>
		/// The text of the header.
		/// </summary>
		public string TitleText
		{
			get { return titleText; }
			set { titleText = value; title.Invalidate(); }
		}

		/// <summary>
		/// The image at the left of the header.
		/// </summary>
		public Image Image
		{
			get { return image; }
			set { image = value; title.Invalidate(); }
		}

		/// <summary>
		/// Draws the header in the highlighted style (white on dark blue) of the main tasks.
		/// </summary>
		public bool SpecialTasks
		{
			get { return specialTasks; }
			set { specialTasks = value; title.Invalidate(); }
		}

		private void title_Paint(object sender, PaintEventArgs e)
		{
			Color back = specialTasks ? Color.FromArgb(33, 93, 198) : Color.White;
			Color fore = specialTasks ? Color.White : Color.FromArgb(33, 93, 198);
			e.Graphics.Clear(back);
			int x = 6;
			if (image != null)
			{
				e.Graphics.DrawImage(image, new Rectangle(4, 4, 16, 16));
				x = 24;
			}
			using (Font bold = new Font(Font, FontStyle.Bold))
				TextRenderer.DrawText(e.Graphics, titleText, bold, new Rectangle(x, 0, title.Width - x, title.Height), fore, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
		}
	}
}
