/*
 * A read-only dialog that lists tweak errors, with one row per error. Init clears the list and
 * then fills it, so it can be called again with another collection. The Close button is both the
 * accept and the cancel button, so Enter and Esc both close it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Cylerio.XMark.Plugins;

namespace Cylerio.XMark.TuneUp
{
	/// <summary>
	/// Lists the errors a tweak reported: message, path, fix, when and whether it is critical.
	/// The caller sets the title.
	/// </summary>
	internal class Errors : System.Windows.Forms.Form
	{
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ColumnHeader columnHeader4;
		private System.Windows.Forms.ColumnHeader columnHeader5;
		private System.Windows.Forms.Panel panel1;
		private Cylerio.NETXP.Controls.XPButton xpButton1;

		public Errors()
		{
			InitializeComponent();
		}

		#region " Windows Form Designer generated code "
		private void InitializeComponent()
		{
			this.listView1 = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
			this.panel1 = new System.Windows.Forms.Panel();
			this.xpButton1 = new Cylerio.NETXP.Controls.XPButton();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
			this.columnHeader1,
			this.columnHeader2,
			this.columnHeader3,
			this.columnHeader4,
			this.columnHeader5});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.FullRowSelect = true;
			this.listView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.listView1.Name = "listView1";
			this.listView1.TabIndex = 0;
			this.listView1.View = System.Windows.Forms.View.Details;
			this.columnHeader1.Text = "Message";
			this.columnHeader1.Width = 200;
			this.columnHeader2.Text = "Path";
			this.columnHeader2.Width = 120;
			this.columnHeader3.Text = "Fix";
			this.columnHeader3.Width = 120;
			this.columnHeader4.Text = "When";
			this.columnHeader4.Width = 120;
			this.columnHeader5.Text = "Critical";
			this.columnHeader5.Width = 50;
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.xpButton1);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel1.DockPadding.All = 8;
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(472, 40);
			this.panel1.TabIndex = 1;
			// 
			// xpButton1
			// 
			this.xpButton1.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.xpButton1.Dock = System.Windows.Forms.DockStyle.Right;
			this.xpButton1.Name = "xpButton1";
			this.xpButton1.Size = new System.Drawing.Size(88, 24);
			this.xpButton1.TabIndex = 0;
			this.xpButton1.Text = "&Close";
			// 
			// Errors
			// 
			this.AcceptButton = this.xpButton1;
			this.CancelButton = this.xpButton1;
			this.ClientSize = new System.Drawing.Size(640, 240);
			this.Controls.Add(this.listView1);
			this.Controls.Add(this.panel1);
			this.DockPadding.All = 8;
			this.MinimizeBox = false;
			this.Name = "Errors";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Errors";
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion

		/// <summary>
		/// One row per error, read by index (the collection may live in the service).
		/// </summary>
		public void Init(TuneUpErrorCollection errors)
		{
			listView1.Items.Clear();
			for (int i = 0; i < errors.Count; i++)
			{
				TuneUpError err = errors[i];
				// The cells follow the column order Message, Path, Fix, When, Critical, and When
				// is shown with its own ToString.
				ListViewItem lvi = new ListViewItem(new string[] {err.Message, err.TuneUpPath, err.Fix, err.When.ToString(), err.Critical ? "Yes" : "No"});
				listView1.Items.Add(lvi);
			}
		}
	}
}
