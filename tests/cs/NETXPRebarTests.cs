/*
 * Tests the NETXP Rebar control, its band list, three renderers and AutoTextBox. Call invokes
 * protected handlers by reflection, Paint draws a rebar into a bitmap with them, and Colours
 * counts the distinct colours in an area to show that something other than a flat fill was drawn
 * there.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Cylerio.NETXP.Controls;
using Xunit;

public class NETXPRebarTests
{
	private static RebarBand Band(int id)
	{
		RebarBand band = new RebarBand();
		band.ID = id;
		return band;
	}

	internal static void Call(Control c, string method, EventArgs e)
	{
		c.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(c, new object[] { e });
	}

	private static Bitmap Paint(Rebar rebar)
	{
		// A bitmap cannot have a zero width or height, so it is at least 1×1, which lets an empty
		// rebar be painted.
		Bitmap bmp = new Bitmap(Math.Max(rebar.Width, 1), Math.Max(rebar.Height, 1));
		using (Graphics g = Graphics.FromImage(bmp))
		{
			PaintEventArgs e = new PaintEventArgs(g, rebar.ClientRectangle);
			// Background first, then foreground, the same order WinForms uses.
			Call(rebar, "OnPaintBackground", e);
			Call(rebar, "OnPaint", e);
		}
		return bmp;
	}

	private static int Colours(Bitmap bmp, Rectangle r)
	{
		System.Collections.Hashtable seen = new System.Collections.Hashtable();
		for (int x = r.Left; x < r.Right; x++)
			for (int y = r.Top; y < r.Bottom; y++) seen[bmp.GetPixel(x, y)] = true;
		return seen.Count;
	}

	[Fact]
	public void BandListFiresChangedOncePerChangeAndFindsBandsByID()
	{
		RebarBandCollection bands = new RebarBandCollection();
		int changed = 0;
		bands.Changed += delegate { changed++; };
		RebarBand a = Band(1), b = Band(2), c = Band(3);

		bands.Add(a);
		bands.Insert(0, b);
		bands.Add(c);
		// Add, Insert and Add each raise Changed once.
		Assert.Equal(3, changed);
		Assert.Equal(new RebarBand[] { b, a, c }, new RebarBand[] { bands[0], bands[1], bands[2] });
		Assert.Same(c, bands.BandFromID(3));

		bands[2] = Band(4);
		bands.Remove(a);
		bands.RemoveAt(0);
		// Setting by index, Remove and RemoveAt add one each, for a total of 6.
		Assert.Equal(6, changed);
		Assert.Single(bands);
		Assert.Equal(4, bands[0].ID);

		bands[0].Child = new TextBox();
		// A Child set on a listed band raises Changed; bands a and c, removed earlier, no longer
		// do.
		Assert.Equal(7, changed);
		a.Child = new TextBox();
		c.Child = new TextBox();
		Assert.Equal(7, changed);
	}

	[Fact]
	public void BandListRules()
	{
		RebarBandCollection bands = new RebarBandCollection();
		int changed = 0;
		bands.Changed += delegate { changed++; };
		RebarBand a = Band(1);

		bands.Remove(a);
		// Removing a band that is not listed raises nothing.
		Assert.Equal(0, changed);
		Assert.Throws<ArgumentOutOfRangeException>(delegate { RebarBand x = bands[0]; });
		Assert.Null(bands.BandFromID(1));

		bands.Add(a);
		bands.Clear();
		// Add and Clear raise one each, and a band that Clear removed no longer reports a Child
		// change.
		Assert.Equal(2, changed);
		a.Child = new TextBox();
		Assert.Equal(2, changed);

		// RemoveAt goes by index: a band listed twice leaves from the place given.
		RebarBand b = Band(2);
		bands.AddRange(new RebarBand[] { a, b, a });
		bands.RemoveAt(2);
		Assert.Same(a, bands[0]);
		Assert.Same(b, bands[1]);
	}

	[Fact]
	public void RebarShowsTwoBandsInARowWithGrippersInEachRenderer()
	{
		IRebarRenderer[] looks = { new RebarRenderers.WindowsDefault(), new RebarRenderers.Office2003(), new RebarRenderers.OfficeXP() };
		foreach (IRebarRenderer look in looks)
		{
			Rebar rebar = new Rebar();
			rebar.Renderer = look;
			rebar.Width = 300;
			ToolBar toolBar = new ToolBar();
			toolBar.Dock = DockStyle.None;
			toolBar.Width = 100;
			TextBox box = new TextBox();
			box.Width = 80;
			RebarBand band1 = new RebarBand(), band2 = new RebarBand();
			band1.Child = toolBar;
			band2.Child = box;
			rebar.Bands.Add(band1);
			rebar.Bands.Add(band2);

			// Bands added to a rebar are numbered from 0 in the order they are added.
			Assert.Equal(new int[] { 0, 1 }, new int[] { band1.ID, band2.ID });
			Assert.Same(rebar, box.Parent);
			// A child starts after the 9-pixel gripper of its band.
			Assert.Equal(9, toolBar.Left);
			// The second band starts at 9 + 100 = 109, plus 2 when the renderer draws band
			// borders, and its child starts 9 gripper pixels after that: 118 or 120.
			Assert.Equal(109 + (look.GetBandBorders() ? 2 : 0) + 9, box.Left);
			Assert.Equal(80, box.Width);
			Assert.True(rebar.Height >= toolBar.Height);

			Bitmap bmp = Paint(rebar);
			// Both gripper areas show more than one colour, so each renderer drew its grippers.
			Assert.True(Colours(bmp, new Rectangle(0, 0, 9, rebar.Height)) > 1);
			Assert.True(Colours(bmp, new Rectangle(box.Left - 9, 0, 9, rebar.Height)) > 1);

			// Too narrow: the text box is cut short before a chevron.
			rebar.Width = 190;
			// A 14-pixel chevron takes the right edge, so with box.Left at 118 the box shrinks to
			// 190 − 14 − 118 = 58.
			Assert.Equal(190 - 14 - box.Left, box.Width);
			Assert.True(Colours(Paint(rebar), new Rectangle(176, 0, 14, rebar.Height)) > 1);

			rebar.Bands.Remove(band1);
			// Removing a band takes its child off the rebar, and the remaining band moves to the
			// front.
			Assert.Null(toolBar.Parent);
			Assert.Equal(9, box.Left);
		}
	}

	[Fact]
	public void Office2003PaintsAnEmptyRebar()
	{
		Rebar rebar = new Rebar();
		rebar.Renderer = new RebarRenderers.Office2003();
		rebar.Size = Size.Empty;
		Paint(rebar);
	}

	[Fact]
	public void AutoTextBoxCompletesTypedTextFromItsItems()
	{
		AutoTextBox box = new AutoTextBox();
		box.Items.AddRange(new object[] { "http://exact.org", "example.com", "exact.org" });
		Type("exa", box);
		Assert.Equal("example.com", box.Text);
		Assert.Equal("mple.com", box.SelectedText);
		Assert.Equal(-1, box.SelectedIndex);
	}

	private static void Type(string text, AutoTextBox box)
	{
		// The key press comes before the text changes, as in typing, and carries the last
		// character.
		Call(box, "OnKeyPress", new KeyPressEventArgs(text[text.Length - 1]));
		box.Text = text;
	}

	[Fact]
	public void AutoTextBoxRules()
	{
		AutoTextBox box = new AutoTextBox();
		box.Items.AddRange(new object[] { "http://exact.org", "example.com" });
		// When the last key is a backspace, no completion happens, and the text stays as set.
		Type("exa\b", box);
		box.Text = "exa";
		Assert.Equal("exa", box.Text);

		box.AutoCompleteHeader = "http://";
		Type("exac", box);
		Assert.Equal("http://exact.org", box.Text);
		Assert.Equal("t.org", box.SelectedText);
	}
}
