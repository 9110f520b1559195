// Writes a .resx of blank placeholder resources, for the art the designers read and the tree lacks.
// Mono's ResXResourceWriter cannot serialise an ImageListStreamer here, so the image stream is built
// in the ImageList stream format that Mono's ImageListStreamer reads ("MSFt" + run-length coded
// header and 32-bit bitmap) and handed to the writer as the "Data" of an ImageListStreamer.
//   mcs tools/ResxPlaceholders.cs -r:System.Windows.Forms -r:System.Drawing -out:/tmp/rp.exe
//   mono /tmp/rp.exe out.resx name=stream:WxHxN[:gg,gg...] name=bitmap:WxH[:gg] name=icon:S
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Resources;
using System.Runtime.Serialization;
using System.Windows.Forms;

[Serializable]
class ImageStream : ISerializable
{
	byte[] data;
	public ImageStream(byte[] data) { this.data = data; }
	public void GetObjectData(SerializationInfo info, StreamingContext context)
	{
		info.SetType(typeof(ImageListStreamer));
		info.AddValue("Data", data);
	}
}

class ResxPlaceholders
{
	// A grey level gg gives the colour gg,gg,gg with alpha gg: one byte repeated, so the run-length
	// code stays short. No level gives transparent images.
	static Color ColorAt(string[] levels, int i)
	{
		if (levels.Length == 0) return Color.Empty;
		int v = Convert.ToInt32(levels[Math.Min(i, levels.Length - 1)], 16);
		return Color.FromArgb(v, v, v, v);
	}

	static byte[] Stream(int w, int h, int n, string[] colors)
	{
		const int cols = 4;
		int rows = (n + cols - 1) / cols, bw = cols * w, bh = rows * h;
		var raw = new MemoryStream();
		var b = new BinaryWriter(raw);
		b.Write((ushort)0x4C49); b.Write((ushort)0x101);            // "IL", version
		b.Write((ushort)n); b.Write((ushort)n); b.Write((ushort)cols);   // count, max, grow (columns)
		b.Write((ushort)w); b.Write((ushort)h); b.Write(0xFFFFFFFF);     // size, no back colour
		b.Write((ushort)0x20);                                           // 32-bit colour, no mask
		for (int i = 0; i < 4; i++) b.Write((short)-1);                  // no overlays
		int pixels = bw * bh * 4;
		b.Write((byte)'B'); b.Write((byte)'M'); b.Write(54 + pixels); b.Write(0); b.Write(54);
		b.Write(40); b.Write(bw); b.Write(bh); b.Write((short)1); b.Write((short)32);
		b.Write(0); b.Write(0); b.Write(0); b.Write(0); b.Write(0); b.Write(0);
		for (int y = bh - 1; y >= 0; y--)
			for (int x = 0; x < bw; x++)
			{
				int i = (y / h) * cols + x / w;
				Color c = i < n ? ColorAt(colors, i) : Color.Empty;
				b.Write(c.B); b.Write(c.G); b.Write(c.R); b.Write(c.A);
			}
		b.Flush();
		byte[] plain = raw.ToArray();
		var rle = new MemoryStream();
		rle.Write(new byte[] { (byte)'M', (byte)'S', (byte)'F', (byte)'t' }, 0, 4);
		for (int i = 0; i < plain.Length; )
		{
			int run = 1;
			while (run < 255 && i + run < plain.Length && plain[i + run] == plain[i]) run++;
			rle.WriteByte((byte)run); rle.WriteByte(plain[i]);
			i += run;
		}
		return rle.ToArray();
	}

	static Bitmap Blank(int w, int h, Color c)
	{
		var bmp = new Bitmap(w, h, PixelFormat.Format32bppArgb);
		using (Graphics g = Graphics.FromImage(bmp)) g.Clear(c);
		return bmp;
	}

	static void Main(string[] args)
	{
		var writer = new ResXResourceWriter(args[0]);
		for (int a = 1; a < args.Length; a++)
		{
			string name = args[a].Substring(0, args[a].IndexOf('='));
			string[] spec = args[a].Substring(name.Length + 1).Split(':');
			string[] size = spec[1].Split('x');
			string[] colors = spec.Length > 2 ? spec[2].Split(',') : new string[0];
			int w = int.Parse(size[0]), h = size.Length > 1 ? int.Parse(size[1]) : w;
			if (spec[0] == "stream")
				writer.AddResource(name, new ImageStream(Stream(w, h, int.Parse(size[2]), colors)));
			else if (spec[0] == "bitmap")
				writer.AddResource(name, Blank(w, h, ColorAt(colors, 0)));
			else
				writer.AddResource(name, Icon.FromHandle(Blank(w, w, Color.Empty).GetHicon()));
		}
		writer.Close();
	}
}
