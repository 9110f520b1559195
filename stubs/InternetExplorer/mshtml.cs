// Stand-in for Internet Explorer's DOM (namespace mshtml), which can't be had here: only the
// members that RenbeTra, syreDor and the X-Mark parts call. Pages are parsed by HtmlAgilityPack;
// AxSHDocVw.AxWebBrowser lays out, paints and measures their text.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using HtmlAgilityPack;

namespace mshtml
{
	public interface DispHTMLDocument
	{
		object onclick { get; set; }
		HTMLElementCollection all { get; }
	}

	public class HTMLDocument : DispHTMLDocument
	{
		internal readonly HtmlDocument doc = new HtmlDocument();
		internal readonly AxSHDocVw.AxWebBrowser host;
		private readonly Dictionary<HtmlNode, HTMLElement> elements = new Dictionary<HtmlNode, HTMLElement>();
		private readonly HTMLWindow2 window = new HTMLWindow2();
		private readonly string _url, _mimeType;

		internal HTMLDocument(AxSHDocVw.AxWebBrowser host, string html, string url, string mimeType)
		{
			this.host = host; _url = url; _mimeType = mimeType; window.host = host;
			// No html is a document still loading, without a body. Like IE, a page without a body
			// gets one around its content.
			if (html == null) return;
			if (html.IndexOf("<body", StringComparison.OrdinalIgnoreCase) < 0) html = "<body>" + html + "</body>";
			doc.LoadHtml(html);
			Scripts.Run(this);
		}

		public IHTMLElement body { get { return Wrap(doc.DocumentNode.Descendants("body").FirstOrDefault()); } }
		public HTMLElementCollection all { get { return new HTMLElementCollection(this, doc.DocumentNode.Descendants().Where(n => n.NodeType == HtmlNodeType.Element)); } }
		public HTMLElementCollection anchors { get { return new HTMLElementCollection(this, doc.DocumentNode.Descendants("a").Where(n => n.Attributes["name"] != null || n.Attributes["id"] != null)); } }
		public HTMLWindow2 parentWindow { get { return window; } }
		public string url { get { return _url; } }
		public string mimeType { get { return _mimeType; } }
		public object onclick { get; set; }
		public void focus() { host.Focus(); }

		public string title
		{
			get
			{
				HtmlNode t = doc.DocumentNode.Descendants("title").FirstOrDefault();
				return t == null ? "" : HtmlEntity.DeEntitize(t.InnerText).Trim();
			}
		}

		/// <summary>One object per element, so that what is set on it (onclick) stays.</summary>
		internal HTMLElement Wrap(HtmlNode n)
		{
			if (n == null || n.NodeType != HtmlNodeType.Element) return null;
			HTMLElement e;
			if (elements.TryGetValue(n, out e)) return e;
			switch (n.Name)
			{
				case "a": e = new HTMLAnchorElementClass(); break;
				case "body": e = new HTMLBody(); break;
				case "table": e = new HTMLTable(); break;
				case "input": e = new HTMLInputElementClass(); break;
				case "textarea": e = new HTMLTextAreaElementClass(); break;
				case "font": e = new HTMLFontElementClass(); break;
				case "b": case "i": case "u": case "s": case "em": case "strong": case "small": case "big":
				case "tt": case "code": case "sub": case "sup": case "strike": case "kbd": case "var": case "cite":
					e = new HTMLPhraseElementClass(); break;
				default: e = new HTMLElement(); break;
			}
			e.node = n; e.document = this;
			return elements[n] = e;
		}

		internal string Resolve(string href)
		{
			try { return new Uri(new Uri(_url), href).AbsoluteUri; } catch { return href; }
		}

		/// <summary>
		/// A click sets window.event and calls the DispId(0) method of each onclick handler from the
		/// element up to the document; then a link is followed. Closing the browser in a handler ends
		/// the click.
		/// </summary>
		internal void Click(HTMLElement el)
		{
			CEventObj ev = new CEventObj(el, "click");
			window.@event = ev;
			foreach (HtmlNode n in el.node.AncestorsAndSelf())
			{
				HTMLElement h;
				if (elements.TryGetValue(n, out h)) Invoke(h.onclick);
			}
			Invoke(onclick);
			window.@event = null;
			if (host.IsDisposed) return;
			HtmlNode a = el.node.AncestorsAndSelf("a").FirstOrDefault(x => x.Attributes["href"] != null);
			if (a != null) host.FollowLink((string)Wrap(a).getAttribute("href"), a.GetAttributeValue("target", ""));
		}

		private void Invoke(object handler)
		{
			if (handler == null || host.IsDisposed) return;
			foreach (System.Reflection.MethodInfo m in handler.GetType().GetMethods())
			{
				DispIdAttribute d = (DispIdAttribute)Attribute.GetCustomAttribute(m, typeof(DispIdAttribute));
				if (d != null && d.Value == 0) { m.Invoke(handler, null); return; }
			}
		}
	}

	public class HTMLDocumentClass : HTMLDocument
	{
		internal HTMLDocumentClass(AxSHDocVw.AxWebBrowser host, string html, string url, string mimeType) : base(host, html, url, mimeType) {}
	}

	public class HTMLWindow2
	{
		internal AxSHDocVw.AxWebBrowser host;
		internal HTMLWindow2() {}
		public IHTMLEventObj @event { get; internal set; }
		public object external { get { return new External(); } }
		public void scrollBy(int x, int y) { host.ScrollBy(x, y); }
	}

	/// <summary>window.external: AddFavorite saves the page as a shortcut in the Favorites folder.</summary>
	public class External
	{
		public void AddFavorite(string url, object title)
		{
			string name = string.Join("_", (Convert.ToString(title) + "").Split(Path.GetInvalidFileNameChars()));
			File.WriteAllText(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Favorites), (name == "" ? "Untitled" : name) + ".url"), "[InternetShortcut]\r\nURL=" + url + "\r\n");
		}
	}

	public interface IHTMLEventObj
	{
		IHTMLElement srcElement { get; }
		string type { get; }
		object returnValue { get; set; }
	}

	internal class CEventObj : IHTMLEventObj
	{
		public CEventObj(IHTMLElement srcElement, string type) { this.srcElement = srcElement; this.type = type; }
		public IHTMLElement srcElement { get; private set; }
		public string type { get; private set; }
		public object returnValue { get; set; }
	}

	public class HTMLElementCollection
	{
		private readonly HTMLDocument document;
		private readonly List<HtmlNode> nodes;
		internal HTMLElementCollection(HTMLDocument document, IEnumerable<HtmlNode> nodes) { this.document = document; this.nodes = nodes.ToList(); }

		/// <summary>The first element with this id or name; null when none.</summary>
		public object item(object name, object index = null)
		{return document.Wrap(nodes.FirstOrDefault(n => n.GetAttributeValue("id", null) == (string)name || n.GetAttributeValue("name", null) == (string)name));}
	}

	public interface IHTMLElement
	{
		string id { get; }
		object getAttribute(string strAttributeName, int lFlags = 0);
		IHTMLElement parentElement { get; }
		HTMLStyle style { get; }
		void scrollIntoView();
		void click();
	}

	public class HTMLElement : IHTMLElement
	{
		internal HtmlNode node;
		internal HTMLDocument document;
		internal HTMLElement() {}

		public string id { get { return node.GetAttributeValue("id", ""); } }
		public IHTMLElement parentElement { get { return document.Wrap(node.ParentNode); } }
		public HTMLStyle style { get { return new HTMLStyle(node); } }
		public object onclick { get; set; }
		public int clientWidth { get { return document.host.Measure(node).Width; } }
		public int clientHeight { get { return document.host.Measure(node).Height; } }
		public void click() { document.Click(this); }
		public void scrollIntoView() { document.host.ScrollTo(node); }

		public string innerHTML
		{
			get { return node.InnerHtml; }
			set { node.InnerHtml = value; document.host.Invalidate(); }
		}

		public string innerText
		{
			get { return AxSHDocVw.AxWebBrowser.Text(node); }
			set { node.InnerHtml = WebUtility.HtmlEncode(value).Replace("\r\n", "<br>").Replace("\n", "<br>"); document.host.Invalidate(); }
		}

		/// <summary>DBNull when the element has no such attribute.</summary>
		public virtual object getAttribute(string strAttributeName, int lFlags = 0)
		{
			HtmlAttribute a = node.Attributes[strAttributeName];
			return a == null ? (object)DBNull.Value : HtmlEntity.DeEntitize(a.Value);
		}

		public override string ToString() { return "[object]"; }
	}

	public class HTMLBody : HTMLElement
	{
		public string scroll
		{
			get { return node.GetAttributeValue("scroll", ""); }
			set { node.SetAttributeValue("scroll", value); }
		}

		public IHTMLTxtRange createTextRange() { return new TxtRange(this); }
	}

	public class HTMLTable : HTMLElement {}
	public class HTMLPhraseElementClass : HTMLElement {}
	public class HTMLFontElementClass : HTMLElement {}

	public class HTMLAnchorElementClass : HTMLElement
	{
		/// <summary>As IE's properties: href resolved against the page, hash the part from "#" on.</summary>
		public override object getAttribute(string strAttributeName, int lFlags = 0)
		{
			if (strAttributeName == "hash")
			{
				string href = base.getAttribute("href") as string ?? "";
				return href.IndexOf('#') < 0 ? "" : href.Substring(href.IndexOf('#'));
			}
			object v = base.getAttribute(strAttributeName, lFlags);
			return strAttributeName == "href" && v is string ? document.Resolve((string)v) : v;
		}

		public override string ToString() { return getAttribute("href") as string ?? ""; }
	}

	public class HTMLInputElementClass : HTMLElement
	{
		public string value { get { return HtmlEntity.DeEntitize(node.GetAttributeValue("value", "")); } }

		/// <summary>An input without a type is a text field.</summary>
		public override object getAttribute(string strAttributeName, int lFlags = 0)
		{
			object v = base.getAttribute(strAttributeName, lFlags);
			return strAttributeName == "type" ? (v as string ?? "text").ToLower() : v;
		}
	}

	public class HTMLTextAreaElementClass : HTMLElement
	{
		public string value { get { return HtmlEntity.DeEntitize(node.InnerText); } }

		public override object getAttribute(string strAttributeName, int lFlags = 0)
		{return strAttributeName == "type" ? "textarea" : base.getAttribute(strAttributeName, lFlags);}
	}

	/// <summary>The element's inline style attribute, one CSS property at a time ("" when unset).</summary>
	public class HTMLStyle
	{
		private readonly HtmlNode node;
		internal HTMLStyle(HtmlNode node) { this.node = node; }

		public string font { get { return Get(node, "font"); } set { Set("font", value); } }
		public string margin { get { return Get(node, "margin"); } set { Set("margin", value); } }
		public string borderStyle { get { return Get(node, "border-style"); } set { Set("border-style", value); } }
		public string zoom { get { return Get(node, "zoom"); } set { Set("zoom", value); } }

		private static string Name(string d) { int i = d.IndexOf(':'); return i < 0 ? "" : d.Substring(0, i).Trim().ToLower(); }

		internal static string Get(HtmlNode n, string name)
		{
			foreach (string d in n.GetAttributeValue("style", "").Split(';'))
				if (Name(d) == name) return d.Substring(d.IndexOf(':') + 1).Trim();
			return "";
		}

		private void Set(string name, string value)
		{
			List<string> l = node.GetAttributeValue("style", "").Split(';').Where(d => Name(d) != "" && Name(d) != name).ToList();
			if (!string.IsNullOrEmpty(value)) l.Add(name + ": " + value);
			node.SetAttributeValue("style", string.Join("; ", l));
		}
	}

	public interface IHTMLTxtRange
	{
		bool execCommand(string cmdID, bool showUI = false, object value = null);
	}

	internal class TxtRange : IHTMLTxtRange
	{
		private readonly HTMLElement body;
		public TxtRange(HTMLElement body) { this.body = body; }

		/// <summary>FontSize puts the range, the whole body, into &lt;font size=n&gt;; no other command is known.</summary>
		public bool execCommand(string cmdID, bool showUI = false, object value = null)
		{
			if (cmdID != "FontSize") return false;
			HtmlNode f = body.node.OwnerDocument.CreateElement("font");
			f.SetAttributeValue("size", Convert.ToString(value));
			List<HtmlNode> l = body.node.ChildNodes.ToList();
			body.node.RemoveAllChildren();
			foreach (HtmlNode c in l) f.AppendChild(c);
			body.node.AppendChild(f);
			body.document.host.Invalidate();
			return true;
		}
	}
}
