/*
 * Tests an input box whose message is shown in an embedded HTML browser control, a small browser
 * test window, and that browser control's navigation, events, cancellation and scroll-bar mapping.
 * Page writes a throwaway HTML file whose title and paragraph carry the given text and which holds
 * a link that opens a new window. Type fills the input box's text field and presses its accept
 * button. Dialogs are driven through Answering, which passes each shown form to a callback and
 * returns the messages said. Field reads private controls by name.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Net;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using RenbeTra;
using WebBrowser = RenbeTra.WebBrowser;
using Xunit;
using static CSTests.XMarkTests;

public class RenbeTraTests
{
	private static string Page(string text)
	{
		// A random file name in the temp folder keeps pages from different tests apart.
		string p = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".html");
		// The link's id, out, and its _blank target are what the new-window test clicks.
		File.WriteAllText(p, "<html><head><title>" + text + "</title></head><body><p>" + text + "</p><a id='out' href='x.html' target='_blank'>out</a></body></html>");
		return p;
	}

	private static void Type(Form f, string reply)
	{
		Field<TextBox>(f, "txtMain").Text = reply;
		f.AcceptButton.PerformClick();
	}

	[Fact]
	public void InputBoxDemoShowsSizedMessageReportsReplyAndDeletesItsImage()
	{
		string image = null, message = null;
		int width = 0, webWidth = 0;
		// The demo's Main is private and static, so it is invoked by reflection. The callback
		// inspects the box while it is up, then replies.
		List<string> said = Answering(f =>
		{
			WebBrowser web = Field<WebBrowser>(f, "webMain");
			message = web.Text;
			// The image's src is cut out of the rendered HTML. The file must exist while the box
			// is shown and must be gone once the demo ends.
			image = System.Text.RegularExpressions.Regex.Match(web.HTML, "src=.([^'\"]*)").Groups[1].Value;
			Assert.True(File.Exists(image));
			width = web.body.clientWidth;
			webWidth = web.Width;
			Type(f, "my reply");
		}, () => typeof(InputBox).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null));

		Assert.Contains("Web Content InputBox", message);
		// The dialog fits the message; Mono scales it once more to its wider font when shown.
		Assert.InRange(width, webWidth * 2 / 3, webWidth);
		// The demo reports the reply in a single message, after a caption line.
		Assert.Equal(new[] {"Your response:\nmy reply"}, said);
		Assert.False(File.Exists(image));
	}

	[Fact]
	public void InputBoxShowOverloadsReturnTheReply()
	{
		Size size = Size.Empty;
		// The callback replies with the box's title, default text and location, so each overload's
		// defaults show up in the string it returns.
		Answering(f => { size = f.Size; Type(f, f.Text + "|" + Field<TextBox>(f, "txtMain").Text + "|" + f.Location); }, () =>
		{
			// With only a prompt, the title is not empty and the default text is empty.
			Assert.Matches("^.+[|][|]", InputBox.Show("Hi"));
			// size holds the last box shown, here one with the default size.
			Assert.True(size.Width > 180 && size.Height > 80);
			Assert.StartsWith("T||", InputBox.Show("Hi", "T"));
			Assert.StartsWith("T|d|", InputBox.Show("Hi", "T", "d"));
			Assert.Equal("T|d|{X=20,Y=30}", InputBox.Show("Hi", "T", "d", new Point(20, 30)));
			Assert.Equal("T|d|{X=20,Y=30}", InputBox.Show("Hi", "T", "d", new Point(20, 30), new Size(400, 300)));
			// The call with an explicit size keeps that size's height of 300.
			Assert.Equal(300, size.Height); // Mono scales the width to its wider font
			// A two-line prompt with the extra false argument still returns the reply.
			Assert.Equal("T|d|{X=20,Y=30}", InputBox.Show("a\nb", "T", "d", new Point(20, 30), new Size(400, 300), false));
		});
	}

	[Fact]
	public void InputBoxReplyIsEmptyOnCancelOrClose()
	{
		// Both Cancel and closing the window give an empty string, not the default text d.
		Answering(f => f.CancelButton.PerformClick(), () => Assert.Equal("", InputBox.Show("Hi", "T", "d")));
		Answering(f => f.Close(), () => Assert.Equal("", InputBox.Show("Hi", "T", "d")));
	}

	[Fact]
	public void WebTestWindowLoadsAnAddressRaisesElementEventsAndCloses()
	{
		// The process-wide default proxy is saved here and put back after the run.
		IWebProxy proxy = WebRequest.DefaultWebProxy;
		// The start page on the web is asked for through this machine, where nothing answers.
		WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:9");
		string page = Page("Local page");
		frmWebTest form = new frmWebTest();
		List<string> said = Answering(f => {}, () =>
		{
			form.Show();
			Field<TextBox>(form, "txtAddress").Text = page;
			Field<Button>(form, "btnGoTo").PerformClick();
			Application.DoEvents(); // a shown browser loads from the message loop, as IE does
			Assert.Equal("Done", Field<Label>(form, "lblStatus").Text);
			// After loading, the address box holds the absolute file URI rather than the typed
			// path.
			Assert.Equal(new Uri(page).AbsoluteUri, Field<TextBox>(form, "txtAddress").Text);
			// A finished load fills the progress bar to the full width of its box.
			Assert.Equal(Field<Panel>(form, "pnlProgressBox").ClientSize.Width, Field<Panel>(form, "pnlProgress").Width);
			Assert.Contains("Local page", Field<WebBrowser>(form, "webBrowser").Text);

			WebBrowser label = Field<WebBrowser>(form, "webLabel");
			Control ie = Field<Control>(label, "webMain");
			// Simulates a left click at (5, 40) on the label browser's inner control. It must
			// raise an element event without closing the window.
			ie.GetType().GetMethod("OnMouseClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(ie, new object[] {new MouseEventArgs(MouseButtons.Left, 1, 5, 40, 0)});
			Assert.False(form.IsDisposed);
			((mshtml.HTMLElement)label.document.all.item("aClose", null)).click();
		});
		WebRequest.DefaultWebProxy = proxy;
		// The first message comes from the simulated click. The second comes from clicking the
		// aClose element, which also closes and disposes the window.
		Assert.True(form.IsDisposed);
		Assert.Equal(new[] {"Event: HTML Object: [object], Type: click, ID: ", "Event: HTML Object: about:blank, Type: click, ID: aClose"}, said);
	}

	[Fact]
	public void WebBrowserNavigatesBackForwardHomeAndRefreshWithItsEvents()
	{
		string one = Page("one"), two = Page("two"), home = Page("home");
		WebBrowser web = new WebBrowser();
		List<string> events = new List<string>();
		// Every handler appends to one list so the test sees the order of events.
		web.BeforeNavigate += (s, e) => events.Add("before " + e.uRL);
		web.NavigateComplete += (s, e) => events.Add("navigated");
		web.ProgressChange += (s, p, max) => events.Add(p + "/" + max);
		web.StatusTextChanged += (s, t) => events.Add(t);
		web.DocumentComplete += (s, u) => events.Add("complete " + u);

		web.Navigate(one);
		Assert.Equal("one", web.Text.Trim().Split('\n')[0]);
		// One Navigate raises, in order: before-navigate with the path as given, an opening
		// status, progress 0/100, navigate-complete, progress 100/100, Done, and document-complete
		// with the absolute URI.
		Assert.Equal(new[] {"before " + one, "Opening page " + one + "...", "0/100", "navigated", "100/100", "Done", "complete " + new Uri(one).AbsoluteUri}, events);
		List<string> titles = new List<string>();
		web.DocumentComplete += (s, u) => titles.Add(web.document.title);
		web.Navigate(two, false);
		web.GoBack();
		web.GoForward();
		web.GoBack();
		web.Refresh2(3);
		web.GoForward();
		web.GoForward();
		// After two, the history is [one, two]. Back gives one, Forward gives two and Back gives
		// one again. Refresh2 reloads one and Forward gives two. The last Forward has nothing
		// ahead and completes no document, so seven calls give six titles.
		Assert.Equal(new[] {"two", "one", "two", "one", "one", "two"}, titles);

		// TweaksTests moves the registry stores of this process to a temporary folder.
		System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(CSTests.TweaksTests).TypeHandle);
		// GoHome reads the start page from this current-user registry value.
		using (RegistryKey k = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Internet Explorer\Main")) k.SetValue("Start Page", home);
		web.GoHome();
		Assert.Equal("home", web.document.title);
		Registry.CurrentUser.DeleteSubKeyTree(@"Software\Microsoft\Internet Explorer");
		// With the key removed, GoHome falls back to about:blank.
		web.GoHome();
		Assert.Equal("about:blank", web.document.url);

		// Shown, the browser loads from the message loop: Navigate waits for the new page.
		using (Form f = new Form())
		{
			f.Controls.Add(web);
			f.Show();
			web.Navigate(two);
			// Even while shown, Navigate returns only once the new page's title is available.
			Assert.Equal("two", web.document.title);
		}
	}

	[Fact]
	public void HandlersCancelNavigationAndNewWindows()
	{
		WebBrowser web = new WebBrowser();
		web.Navigate(Page("one"));
		bool asked = false;
		// Cancelling before-navigate keeps the first page loaded.
		web.BeforeNavigate += (s, e) => e.cancel = true;
		// The new-window handler runs and cancels, so the link neither opens a form nor changes
		// the current page.
		web.NewWindow += (s, e) => { asked = true; e.cancel = true; };
		web.Navigate(Page("two"), false);
		Assert.Equal("one", web.document.title);
		// The form count is taken before the click so that a stray new window would show up as an
		// extra open form.
		int forms = Application.OpenForms.Count;
		((mshtml.HTMLElement)web.document.all.item("out", null)).click();
		Assert.True(asked);
		Assert.Equal(forms, Application.OpenForms.Count);
		Assert.Equal("one", web.document.title);
	}

	[Fact]
	public void ScrollBarsMapToTheBodysScroll()
	{
		WebBrowser web = new WebBrowser();
		// A new browser reports no scroll bars.
		Assert.Equal(WebBrowser.ieScrollBars.None, web.ScrollBars);
		web.ScrollBars = WebBrowser.ieScrollBars.Always;
		// Always maps to the body's scroll attribute value yes.
		Assert.Equal("yes", web.body.scroll);
		web.ScrollBars = WebBrowser.ieScrollBars.Auto;
		Assert.Equal(WebBrowser.ieScrollBars.Auto, web.ScrollBars);
		// A value outside the enum is written as auto.
		web.ScrollBars = (WebBrowser.ieScrollBars)7;
		Assert.Equal("auto", web.body.scroll);
		// A body value the mapping does not know reads back as None.
		web.body.scroll = "maybe";
		Assert.Equal(WebBrowser.ieScrollBars.None, web.ScrollBars);
	}
}
