// Stand-in for the Shockwave Flash ActiveX control (namespace AxShockwaveFlashObjects), which
// can't be had here: only the members that zaldeToDVD calls. It plays no movie: it paints the
// movie's file name, and no movie here raises FSCommand.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace AxShockwaveFlashObjects
{
	public class _IShockwaveFlashEvents_FSCommandEvent
	{
		public string command;
		public string args;
		public _IShockwaveFlashEvents_FSCommandEvent(string command, string args) { this.command = command; this.args = args; }
	}

	public class AxShockwaveFlash : Control, ISupportInitialize
	{
		private string movie = "";
		private bool playing;

		public AxHost.State OcxState { get; set; }
		public void BeginInit() {}
		public void EndInit() {}

		/// <summary>The control takes every key, so the form sees them through KeyPreview.</summary>
		protected override bool IsInputKey(Keys keyData) { return true; }

		public event EventHandler<_IShockwaveFlashEvents_FSCommandEvent> FSCommand;

		public int ScaleMode { get; set; }
		public string Movie { get { return movie; } set { movie = value; Invalidate(); } }
		public void Play() { playing = true; Invalidate(); }

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			string text = movie.Substring(movie.LastIndexOfAny(new[] { '\\', '/' }) + 1) + (playing ? " (playing)" : "");
			using (var format = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
				e.Graphics.DrawString(text, Font, Brushes.Silver, ClientRectangle, format);
		}
	}
}
