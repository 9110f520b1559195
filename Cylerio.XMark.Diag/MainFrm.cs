/*
 * Fills a list with the IDiagTest plug-ins of the Plugins manager, which must be set before the
 * form loads. The chosen test runs from the Run button, a double-click or Enter. Tests sit in a
 * sorted list keyed by category and name, and the list box gets those keys in the same order, so a
 * list box index is also an index into tests.
 */
using System;
using System.Collections;
using System.Windows.Forms;

using Cylerio.XMark.Plugins;

namespace Cylerio.XMark.Diag
{
	/// <summary>
	/// The Diagnostics window: lists the IDiagTest plug-ins of Plugins by category and name, shows
	/// the chosen one's description and runs it.
	/// </summary>
	internal class MainFrm : Form
	{
		public PluginManager Plugins;

		/// <summary>
		/// The tests keyed "Category / Name", in the order of the list.
		/// </summary>
		SortedList tests = new SortedList();

		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ListBox listBox1;
		private System.Windows.Forms.Label lblDescription;
		private Cylerio.NETXP.Controls.XPButton button1;
		private Cylerio.NETXP.Controls.XPButton button2;

		public MainFrm()
		{
			InitializeComponent();
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.listBox1 = new System.Windows.Forms.ListBox();
			this.lblDescription = new System.Windows.Forms.Label();
			this.button1 = new Cylerio.NETXP.Controls.XPButton();
			this.button2 = new Cylerio.NETXP.Controls.XPButton();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(8, 8);
			this.label1.Size = new System.Drawing.Size(296, 16);
			this.label1.Text = "Choose a test:";
			// 
			// listBox1
			// 
			this.listBox1.Location = new System.Drawing.Point(8, 24);
			this.listBox1.Name = "listBox1";
			this.listBox1.Size = new System.Drawing.Size(296, 108);
			this.listBox1.TabIndex = 0;
			this.listBox1.SelectedIndexChanged += new System.EventHandler(this.listBox1_SelectedIndexChanged);
			this.listBox1.DoubleClick += new System.EventHandler(this.button1_Click);
			// 
			// lblDescription
			// 
			this.lblDescription.Location = new System.Drawing.Point(8, 140);
			this.lblDescription.Name = "lblDescription";
			this.lblDescription.Size = new System.Drawing.Size(296, 48);
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(8, 196);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(96, 23);
			this.button1.TabIndex = 1;
			this.button1.Text = "&Run Test";
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// button2
			// 
			this.button2.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.button2.Location = new System.Drawing.Point(208, 196);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size(96, 23);
			this.button2.TabIndex = 2;
			this.button2.Text = "&Close";
			// 
			// MainFrm
			// 
			this.AcceptButton = this.button1;
			this.CancelButton = this.button2;
			this.ClientSize = new System.Drawing.Size(312, 228);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.listBox1);
			this.Controls.Add(this.lblDescription);
			this.Controls.Add(this.button1);
			this.Controls.Add(this.button2);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "MainFrm";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "System Diagnostics";
			this.Load += new System.EventHandler(this.MainFrm_Load);
			this.ResumeLayout(false);
		}
		#endregion

		private void MainFrm_Load(object sender, System.EventArgs e)
		{
			foreach (object plugin in Plugins.Plugins)
			{
				IDiagTest test = plugin as IDiagTest;
				if (test != null)
				{
					// The indexer replaces an entry with an equal key where Add would throw, so of
					// two plug-ins with the same category and name only the last is listed.
					tests[test.TestInfo.Category + " / " + test.TestInfo.Name] = test;
				}
			}
			foreach (string name in tests.Keys)
			{
				listBox1.Items.Add(name);
			}
			if (listBox1.Items.Count > 0)
			{
				listBox1.SelectedIndex = 0;
			}
		}

		private void listBox1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			lblDescription.Text = ((IDiagTest)tests.GetByIndex(listBox1.SelectedIndex)).TestInfo.Description;
		}

		private void button1_Click(object sender, System.EventArgs e)
		{
			// No test runs while nothing is selected.
			if (listBox1.SelectedIndex >= 0)
			{
				((IDiagTest)tests.GetByIndex(listBox1.SelectedIndex)).Run();
			}
		}
	}
}
