/*
 * A dialog that fills its list from the Tune\Backups folders when it loads, keeping each folder
 * path in its item's Tag. Selecting an item turns on Restore, and Restore sends every file in that
 * folder through TuneCtl. TuneCtl must be set before Restore is clicked.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using Cylerio.NETXP.Utility;
using Cylerio.XMark.Plugins;

namespace Cylerio.XMark.TuneUp
{
	/// <summary>
	/// Lists the backups that Apply Settings made (the Tune\Backups\&lt;file time&gt; folders),
	/// newest first, and restores the chosen one: each saved tweak's settings are loaded into it
	/// and applied.
	/// </summary>
	internal class Backups : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.Panel panel1;
		private Cylerio.NETXP.Controls.XPButton xpButton1;
		private Cylerio.NETXP.Controls.XPButton xpButton2;
		public TuneUpControl TuneCtl;

		public Backups()
		{
			InitializeComponent();
		}

		#region " Windows Form Designer generated code "
		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.listView1 = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.panel1 = new System.Windows.Forms.Panel();
			this.xpButton1 = new Cylerio.NETXP.Controls.XPButton();
			this.xpButton2 = new Cylerio.NETXP.Controls.XPButton();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.Dock = System.Windows.Forms.DockStyle.Top;
			this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(456, 40);
			this.label1.TabIndex = 0;
			this.label1.Text = "A backup is made each time you apply settings. Choose one from the list and click Restore to write its settings back to the registry.";
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
			this.columnHeader1});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.FullRowSelect = true;
			this.listView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.listView1.MultiSelect = false;
			this.listView1.Name = "listView1";
			this.listView1.TabIndex = 1;
			this.listView1.View = System.Windows.Forms.View.Details;
			this.listView1.SelectedIndexChanged += new System.EventHandler(this.listView1_SelectedIndexChanged);
			this.columnHeader1.Text = "Date";
			this.columnHeader1.Width = 240;
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.xpButton1);
			this.panel1.Controls.Add(this.xpButton2);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel1.DockPadding.All = 8;
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(456, 40);
			this.panel1.TabIndex = 2;
			// 
			// xpButton1
			// 
			this.xpButton1.Dock = System.Windows.Forms.DockStyle.Left;
			this.xpButton1.Enabled = false;
			this.xpButton1.Name = "xpButton1";
			this.xpButton1.Size = new System.Drawing.Size(88, 24);
			this.xpButton1.TabIndex = 0;
			this.xpButton1.Text = "&Restore";
			this.xpButton1.Click += new System.EventHandler(this.xpButton1_Click);
			// 
			// xpButton2
			// 
			this.xpButton2.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.xpButton2.Dock = System.Windows.Forms.DockStyle.Right;
			this.xpButton2.Name = "xpButton2";
			this.xpButton2.Size = new System.Drawing.Size(88, 24);
			this.xpButton2.TabIndex = 1;
			this.xpButton2.Text = "&Close";
			// 
			// Backups
			// 
			this.CancelButton = this.xpButton2;
			this.ClientSize = new System.Drawing.Size(472, 280);
			this.Controls.Add(this.listView1);
			this.Controls.Add(this.panel1);
			this.Controls.Add(this.label1);
			this.DockPadding.All = 8;
			this.MinimizeBox = false;
			this.Name = "Backups";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Backups";
			this.Load += new System.EventHandler(this.Backups_Load);
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion

		private void Backups_Load(object sender, System.EventArgs e)
		{
			string[] dirs;
			try
			{
				dirs = Directory.GetDirectories(Application.StartupPath + "\\Tune\\Backups");
			}
			catch (Exception)
			{
				// A missing or unreadable Backups folder leaves the list empty instead of failing
				// the load.
				return;
			}
			long[] times = new long[dirs.Length];
			for (int i = 0; i < dirs.Length; i++)
			{
				// Each folder name is read as a file time, and Array.Sort orders dirs by these
				// keys; for example, folders 200 and 100 end up as 100, 200.
				times[i] = long.Parse(Path.GetFileName(dirs[i]));
			}
			Array.Sort(times, dirs);
			// Walking the sorted arrays backwards lists the newest backup first.
			for (int i = dirs.Length - 1; i >= 0; i--)
			{
				DateTime date = DateTime.FromFileTime(times[i]);
				ListViewItem lvi = new ListViewItem(date.ToLongDateString() + " " + date.ToLongTimeString());
				lvi.Tag = dirs[i];
				listView1.Items.Add(lvi);
			}
		}

		private void listView1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// Restore reads SelectedItems[0], so it stays off until an item is selected.
			xpButton1.Enabled = listView1.SelectedItems.Count > 0;
		}

		/// <summary>
		/// Each file is handled on its own, so one failing tweak does not stop the others.
		/// </summary>
		private void xpButton1_Click(object sender, System.EventArgs e)
		{
			foreach (string file in Directory.GetFiles((string)listView1.SelectedItems[0].Tag))
			{
				try
				{
					// A file named "A.B.xml" is looked up as the tweak "A/B".
					ITuneUp tuneUp = TuneCtl.FindTuneUp(Path.GetFileNameWithoutExtension(file).Replace(".", "/"));
					StreamReader reader = new StreamReader(file);
					TuneCtl.DeserializeConfig(tuneUp, reader);
					reader.Close();
					tuneUp.Apply();
				}
				catch (Exception ex)
				{
					// The error is reported and the loop goes on, and the notice below is still
					// shown.
					TuneCtl.mainForm.HandleException(ex, ErrorLevel.Normal);
				}
			}
			Msg.Notify(this, Application.ProductName, "The backup was restored.");
			Close();
		}
	}
}
