/*
 * Shows a list of test errors in a form that Close or Escape dismisses. Init clears the list view
 * and adds one row per TestError, with its five strings in the column order set in
 * InitializeComponent.
 */
using System;
using System.Windows.Forms;
using Cylerio.XMark.Plugins;

namespace Cylerio.XMark.Bmark
{
	/// <summary>
	/// The errors of a test, as View Errors on the Testing page shows them.
	/// </summary>
	internal class Errors : Form
	{
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Button btnClose;

		public Errors()
		{
			InitializeComponent();
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			this.listView1 = new System.Windows.Forms.ListView();
			this.panel1 = new System.Windows.Forms.Panel();
			this.btnClose = new System.Windows.Forms.Button();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// listView1
			// 
			this.listView1.Columns.Add("Message", 160);
			this.listView1.Columns.Add("Test", 120);
			this.listView1.Columns.Add("Fix", 200);
			this.listView1.Columns.Add("When", 120);
			this.listView1.Columns.Add("Critical", 50);
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.FullRowSelect = true;
			this.listView1.Name = "listView1";
			this.listView1.View = System.Windows.Forms.View.Details;
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.btnClose);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel1.Size = new System.Drawing.Size(672, 40);
			// 
			// btnClose
			// 
			this.btnClose.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
			this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnClose.Location = new System.Drawing.Point(584, 8);
			this.btnClose.Size = new System.Drawing.Size(80, 23);
			this.btnClose.Text = "&Close";
			// 
			// Errors
			// 
			this.CancelButton = this.btnClose;
			this.ClientSize = new System.Drawing.Size(672, 240);
			this.Controls.Add(this.listView1);
			this.Controls.Add(this.panel1);
			this.Name = "Errors";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Errors";
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion

		/// <summary>
		/// Lists the errors: message, test path, fix, when, and whether critical.
		/// </summary>
		public void Init(TestErrorCollection errors)
		{
			// Clearing first lets Init be called again without stacking rows.
			listView1.Items.Clear();
			foreach (TestError te in errors)
				listView1.Items.Add(new ListViewItem(new string[] { te.Message, te.TestPath, te.Fix, te.When.ToString(), te.Critical ? "Yes" : "No" }));
		}
	}
}
