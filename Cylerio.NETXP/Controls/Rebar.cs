using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// A strip that lays out its bands in a row, each band's child after a gripper, and paints
	/// through an <see cref="IRebarRenderer"/>. A band cut off at the right end gets a chevron.
	/// </summary>
	[Designer(typeof(RebarDesigner))]
	public class Rebar : Control
	{
		private const int GripperWidth = 9;
		private const int BorderWidth = 2;
		private const int ChevronWidth = 14;

		private RebarBandCollection m_bands = new RebarBandCollection();
		private IRebarRenderer m_renderer = new RebarRenderers.WindowsDefault();
		private Rectangle[] m_bounds = new Rectangle[0];
		private Rectangle m_chevron = Rectangle.Empty;

		public Rebar()
		{
			SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.ResizeRedraw, true);
			m_bands.Changed += new EventHandler(Bands_Changed);
		}

		/// <summary>
		/// Gets the bands of the rebar.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public RebarBandCollection Bands
		{
			get { return m_bands; }
		}

		/// <summary>
		/// Gets or sets the look and feel (one of <see cref="RebarRenderers"/>).
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IRebarRenderer Renderer
		{
			get { return m_renderer; }
			set { m_renderer = value; PerformLayout(); Invalidate(); }
		}

		private void Bands_Changed(object sender, EventArgs e)
		{
			foreach (Control c in new ArrayList(Controls))
			{
				bool inBand = false;
				foreach (RebarBand band in m_bands) inBand |= band.Child == c;
				if (!inBand) Controls.Remove(c);
			}
			foreach (RebarBand band in m_bands)
			{
				if (band.ID == -1) band.ID = m_bands.NextID();
				if (band.Child != null && band.Child.Parent != this) Controls.Add(band.Child);
			}
			PerformLayout();
			Invalidate();
		}

		protected override void OnLayout(LayoutEventArgs levent)
		{
			base.OnLayout(levent);
			int height = 0;
			foreach (RebarBand band in m_bands)
				if (band.Child != null) height = Math.Max(height, band.Child.Height + 4);
			if (height > 0 && height != Height) Height = height;

			int x = 0;
			m_bounds = new Rectangle[m_bands.Count];
			m_chevron = Rectangle.Empty;
			for (int i = 0; i < m_bands.Count; i++)
			{
				if (i > 0 && m_renderer.GetBandBorders()) x += BorderWidth;
				Control child = m_bands[i].Child;
				int width = child == null ? 0 : m_bands[i].m_width;

				// The first band that does not fit is cut short before a chevron, and the bands
				// after it are put out of sight.
				if (x + GripperWidth + width > ClientSize.Width && m_chevron.IsEmpty)
				{
					width = Math.Max(ClientSize.Width - ChevronWidth - x - GripperWidth, 0);
					m_chevron = new Rectangle(x + GripperWidth + width, 0, ChevronWidth, ClientSize.Height);
				}
				m_bounds[i] = new Rectangle(x, 0, GripperWidth + width, ClientSize.Height);
				if (child != null)
					child.SetBounds(x + GripperWidth, (ClientSize.Height - child.Height) / 2, width, child.Height);
				x = m_chevron.IsEmpty ? x + GripperWidth + width : ClientSize.Width;
			}
		}

		protected override void OnPaintBackground(PaintEventArgs pevent)
		{
			base.OnPaintBackground(pevent);
			m_renderer.DrawBackgroundBitmap(pevent.Graphics, ClientRectangle);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			Color highlight, shadow;
			m_renderer.GetColorScheme(out highlight, out shadow);
			for (int i = 0; i < m_bounds.Length; i++)
			{
				Rectangle r = m_bounds[i];
				m_renderer.DrawBandBackground(m_bands[i], e.Graphics, r, false);
				m_renderer.DrawGripper(e.Graphics, new Rectangle(r.Left, r.Top, GripperWidth, r.Height), false);
				if (i > 0 && m_renderer.GetBandBorders())
				{
					e.Graphics.DrawLine(new Pen(shadow), r.Left - 2, r.Top, r.Left - 2, r.Bottom);
					e.Graphics.DrawLine(new Pen(highlight), r.Left - 1, r.Top, r.Left - 1, r.Bottom);
				}
			}
			if (!m_chevron.IsEmpty)
				m_renderer.DrawChevron(e.Graphics, m_chevron, DrawItemState.None, false);
			base.OnPaint(e);
		}
	}
}
