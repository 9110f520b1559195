using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// A task link: a link label with a 16 x 16 image drawn at its left, the text following it.
	/// </summary>
	public class XPLink : LinkLabel
	{
		private Image image;

		public XPLink()
		{
			Padding = new Padding(20, 0, 0, 0);
			TextAlign = ContentAlignment.MiddleLeft;
		}

		/// <summary>
		/// The image at the left of the text; the label's own image is not used.
		/// </summary>
		public new Image Image
		{
			get { return image; }
			set { image = value; Invalidate(); }
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			if (image != null)
				e.Graphics.DrawImage(image, new Rectangle(0, (Height - 16) / 2, 16, 16));
		}
	}
}
