using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// A task link: a link label with a 16 x 16 image drawn at its left and the text after it.
	/// The label lays its link out from x = 0, so the text is painted 20 pixels to the right and
	/// the mouse is moved back by as much before the label tests it against the link.
	/// </summary>
	public class XPLink : LinkLabel
	{
		private const int ImageWidth = 20;
		private Image image;

		public XPLink()
		{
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
			InvokePaintBackground(this, e);
			if (image != null)
				e.Graphics.DrawImage(image, new Rectangle(0, (Height - 16) / 2, 16, 16));
			using (Font font = new Font(Font, FontStyle.Underline))
				TextRenderer.DrawText(e.Graphics, Text, font, new Rectangle(ImageWidth, 0, Width - ImageWidth, Height), Enabled ? LinkColor : DisabledLinkColor, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(Shift(e));
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(Shift(e));
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(Shift(e));
		}

		private static MouseEventArgs Shift(MouseEventArgs e)
		{
			return new MouseEventArgs(e.Button, e.Clicks, e.X - ImageWidth, e.Y, e.Delta);
		}
	}
}
