using System;
using System.Windows.Forms;

namespace Cylerio.NETXP.Controls
{
	/// <summary>
	/// A combo box that completes the typed text with the first of its items that begins with it,
	/// the added part selected so that the next key types over it.
	/// </summary>
	public class AutoTextBox : ComboBox
	{
		private string m_header = "";
		private bool m_typed = false;

		/// <summary>
		/// Gets or sets a text that items may carry before the typed text (such as "http://").
		/// </summary>
		public string AutoCompleteHeader
		{
			get { return m_header; }
			set { m_header = value; }
		}

		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			// Only a typed character completes; Backspace and other control keys do not.
			m_typed = !Char.IsControl(e.KeyChar);
			base.OnKeyPress(e);
		}

		protected override void OnTextChanged(EventArgs e)
		{
			if (m_typed)
			{
				m_typed = false;
				string typed = Text;
				int index = FindString(typed);
				if (index < 0)
				{
					typed = m_header + typed;
					index = FindString(typed);
				}
				if (index >= 0)
				{
					// SelectedText leaves the selected item alone, so completing does not pick it.
					string item = GetItemText(Items[index]);
					SelectAll();
					SelectedText = item;
					Select(typed.Length, item.Length - typed.Length);
				}
			}
			base.OnTextChanged(e);
		}
	}
}
