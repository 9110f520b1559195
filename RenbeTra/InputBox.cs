/*
 * Shows a modal dialog whose message is HTML and returns the text the user typed. Each shorter
 * Show overload forwards to the next longer one, filling in the application's product name as the
 * title, an empty default, and Point.Empty and Size.Empty, which the dialog reads as "let the form
 * decide". The full overload builds an frmInputBox, shows it modally and reads its text before
 * disposing it. Main is a demo: it writes an embedded GIF to a temporary file so the HTML can
 * point an img tag at that path, shows the box, reports the answer and deletes the file.
 */
using System;
using System.IO;
using System.Reflection;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Imaging;

namespace RenbeTra
{
	/// <summary>
	/// A web content input box.
	/// </summary>
	public class InputBox
	{
		private InputBox() {}
		public static string Show(string HTMLMessage)
		{return Show(HTMLMessage, System.Windows.Forms.Application.ProductName, "", System.Drawing.Point.Empty, System.Drawing.Size.Empty);}

		public static string Show(string HTMLMessage, string Title)
		{return Show(HTMLMessage, Title, "", System.Drawing.Point.Empty, System.Drawing.Size.Empty);}

		public static string Show(string HTMLMessage, string Title, string Default)
		{return Show(HTMLMessage, Title, Default, System.Drawing.Point.Empty, System.Drawing.Size.Empty);}

		public static string Show(string HTMLMessage, string Title, string Default, System.Drawing.Point location)
		{return Show(HTMLMessage, Title, Default, location, System.Drawing.Size.Empty);}

		public static string Show(string HTMLMessage, string Title, string Default, System.Drawing.Point location, System.Drawing.Size size)
		{return Show(HTMLMessage, Title, Default, location, size, true);}

		public static string Show(string HTMLMessage, string Title, string Default, System.Drawing.Point location, System.Drawing.Size size, bool ReplaceSlashN)
		{
			// HTML ignores raw line breaks, so with ReplaceSlashN each "\n" becomes a break tag;
			// for example "a\nb" becomes "a<BR>b".
			if (ReplaceSlashN) HTMLMessage = HTMLMessage.Replace("\n", "<BR>");
			using (frmInputBox dlg = new frmInputBox(HTMLMessage, Default, Title, location, size))
			{
				dlg.ShowDialog();
				// The form clears its text box on any close other than OK, so a cancelled dialog
				// returns an empty string.
				return dlg.DialogText;
			}
		}

		[STAThread]
		private static void Main()
		{
			// The image is written to disk because the message HTML can only reference it through
			// a file path.
			string filename = Path.GetTempFileName();
			using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("RenbeTra.Rallania.gif"))
			using (Image img=Image.FromStream(stream, true))
				img.Save(filename, ImageFormat.Gif);

			string HTML = "<table><tr>";
			HTML += "<td><img src='" + filename + "'></td>";
			HTML += "<td valign='center' align='center' style='font: bold 10pt verdana; color: blue'>Web Content InputBox</td>";
			HTML +="</tr></table><br>";
			HTML += "Developed by Jane Doe<br>Sample Software Studio<br><br>";
			HTML += "For free use to encourage the continued<br>development of a newer and better world.<br><br>";
			HTML += "<a href='http://www.author.example/jane' target='_blank'>Jane Doe's Website</a><br>";
			HTML += "Published on <a href='http://www.devhood.com' target='_blank'>DevHood</a>";
			string Response = InputBox.Show(HTML, "Example InputBox", "Default Text");

			// An empty string covers both a cancelled dialog and an empty OK, so the two cannot be
			// told apart here.
			if (Response.Equals("")) MessageBox.Show("Canceled or a blank response."); 
			else MessageBox.Show("Your response:\n" + Response);

			// The file is deleted only after the dialog has closed, because the displayed HTML
			// reads the image from it.
			File.Delete(filename);

		}


	}
}
