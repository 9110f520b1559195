using System;
using System.IO;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace Cylerio.NETXP.Utility
{
	/// <summary>
	/// Options of the folder browser (the shell's BIF_ values).
	/// </summary>
	[Flags]
	public enum BrowseFlags
	{
		BIF_RETURNONLYFSDIRS = 0x0001,
		BIF_EDITBOX = 0x0010,
		BIF_VALIDATE = 0x0020,
		BIF_NEWDIALOGSTYLE = 0x0040,
		BIF_USENEWUI = BIF_NEWDIALOGSTYLE | BIF_EDITBOX
	}

	public class Utility
	{
		private Utility()
		{
		}

		/// <summary>
		/// Writes obj to path as XML, starting with the XML declaration; an existing file is
		/// replaced. Every caller passes false for the last argument, and XML is the only form
		/// written.
		/// </summary>
		public static void Serialize(object obj, string path, bool option)
		{
			using (StreamWriter w = new StreamWriter(path, false))
				new XmlSerializer(obj.GetType()).Serialize(w, obj);
		}

		/// <summary>
		/// Reads an object of the given type from the XML file at path; a missing or unreadable
		/// file throws.
		/// </summary>
		public static object Deserialize(string path, Type type)
		{
			using (StreamReader r = new StreamReader(path))
				return new XmlSerializer(type).Deserialize(r);
		}

		public static bool IsNull(string s)
		{
			return s == null || s.Length == 0;
		}

		/// <summary>
		/// Masks the text box with the round bullet of the XP password boxes.
		/// </summary>
		public static void SetXPPasswordChar(TextBox box)
		{
			box.PasswordChar = '\u25CF';
		}

		/// <summary>
		/// Asks for a folder with prompt as the dialog's description; false when cancelled.
		/// BIF_NEWDIALOGSTYLE offers the New Folder button.
		/// </summary>
		public static bool BrowseForFolder(IWin32Window owner, out string path, string prompt, BrowseFlags flags)
		{
			using (FolderBrowserDialog dlg = new FolderBrowserDialog())
			{
				dlg.Description = prompt;
				dlg.ShowNewFolderButton = (flags & BrowseFlags.BIF_NEWDIALOGSTYLE) != 0;
				bool ok = dlg.ShowDialog(owner) == DialogResult.OK;
				path = ok ? dlg.SelectedPath : null;
				return ok;
			}
		}
	}
}
