// Stand-in for Internet Explorer's script host and the ActiveX objects that pages create, which
// can't be had here: a page's inline scripts run through Jint as the page loads, with
// document.write and the XMLHTTP and XMLDOM objects (called members only).
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml;
using System.Xml.Xsl;
using HtmlAgilityPack;
using Jint;

namespace mshtml
{
	internal static class Scripts
	{
		/// <summary>
		/// Runs the page's inline scripts in order, in one engine; what a script writes takes its
		/// place. A script that fails is left out and the page goes on, as in IE.
		/// </summary>
		internal static void Run(HTMLDocument d)
		{
			Engine engine = null;
			foreach (HtmlNode s in d.doc.DocumentNode.Descendants("script").ToList())
			{
				if (engine == null)
				{
					engine = new Engine();
					engine.SetValue("__create", new Func<string, object>(progid => Create(d, progid)));
					engine.Execute("function ActiveXObject(progid) { return __create(progid); }");
				}
				Writer written = new Writer();
				engine.SetValue("document", written);
				try { engine.Execute(s.InnerHtml); } catch (Exception) {}
				HtmlNode output = d.doc.CreateElement("span");
				output.InnerHtml = written.text.ToString();
				s.ParentNode.ReplaceChild(output, s);
			}
		}

		private static object Create(HTMLDocument d, string progid)
		{
			if (progid.EndsWith(".XMLHTTP", StringComparison.OrdinalIgnoreCase)) return new XMLHTTP(d);
			if (progid.EndsWith(".XMLDOM", StringComparison.OrdinalIgnoreCase)) return new XMLDOM(d);
			throw new NotSupportedException("Automation server can't create object " + progid);
		}

		public class Writer
		{
			internal readonly StringBuilder text = new StringBuilder();
			public void write(object html) { text.Append(html); }
		}

		/// <summary>Fetches an address relative to the page (file or http).</summary>
		public class XMLHTTP
		{
			private readonly HTMLDocument d;
			private WebRequest request;
			public string ResponseText;
			internal XMLHTTP(HTMLDocument d) { this.d = d; }

			public void Open(string method, string url, bool async)
			{
				request = WebRequest.Create(d.Resolve(url));
				request.Method = method;
				request.Timeout = 15000;
			}

			public void Send()
			{
				using (WebResponse response = request.GetResponse())
				using (StreamReader s = new StreamReader(response.GetResponseStream())) ResponseText = s.ReadToEnd();
			}
		}

		/// <summary>An XML document: loaded from text or from an address relative to the page, transformed by a stylesheet.</summary>
		public class XMLDOM
		{
			private readonly HTMLDocument d;
			private readonly XmlDocument xml = new XmlDocument();
			public bool async = true;
			internal XMLDOM(HTMLDocument d) { this.d = d; }

			public bool loadXML(string text)
			{
				try { xml.LoadXml(text); return true; } catch (XmlException) { return false; }
			}

			public bool load(string url)
			{
				try { xml.Load(d.Resolve(url)); return true; } catch (Exception) { return false; }
			}

			public string transformNode(XMLDOM stylesheet)
			{
				XslCompiledTransform t = new XslCompiledTransform();
				t.Load(stylesheet.xml);
				StringWriter w = new StringWriter();
				t.Transform(xml, null, w);
				return w.ToString();
			}
		}
	}
}
