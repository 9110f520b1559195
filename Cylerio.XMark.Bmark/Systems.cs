/*
 * Shows the systems of SysCfg.xml in a checked list, each with its selected tests from
 * TestCfg.xml, and writes both files back after every add, removal, completed configuration or
 * check change. Load reads both DataSets. Each ListViewItem keeps its DataRow in Tag, so edits go
 * to the row and the item's text is then refreshed from it. Configure opens SystemConfig with the
 * test paths that the static LoadTests stored in cache for that address, then replaces that
 * address's test rows with the chosen ones. IsValid checks the rows, not the list.
 */
using System;
using System.Collections;
using System.Data;
using System.Windows.Forms;
using Cylerio.NETXP.Controls;
using Cylerio.XMark.Plugins;

namespace Cylerio.XMark.Bmark
{
	/// <summary>
	/// The first page of the wizard: the systems of Data\SysCfg.xml (Address, Password as the
	/// service's AlphaEncode, Checked) and the tests chosen for each in Data\TestCfg.xml (System,
	/// Path "Category/Name", Selected). Each change is saved at once: the Testing page reads the
	/// files.
	/// </summary>
	internal class Systems : UserControl
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.Panel xPanel3;
		private Cylerio.NETXP.Controls.XPButton xpButton1;
		private Cylerio.NETXP.Controls.XPButton xpButton2;
		private Cylerio.NETXP.Controls.XPButton xpButton3;
		private System.Windows.Forms.Label label5;

		public IMainForm mainForm;
		/// <summary>
		/// Both are null until the Load event; the handlers and IsValid use them without a null
		/// check, so Load must run first.
		/// </summary>
		private DataSet sys, tests;

		/// <summary>
		/// The paths "Category/Name" of the tests of each system's server, by address.
		/// </summary>
		private static Hashtable cache = new Hashtable();

		public Systems()
		{
			InitializeComponent();
		}

		#region Component Designer generated code
		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.label3 = new System.Windows.Forms.Label();
			this.listView1 = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.xPanel3 = new System.Windows.Forms.Panel();
			this.xpButton1 = new Cylerio.NETXP.Controls.XPButton();
			this.xpButton2 = new Cylerio.NETXP.Controls.XPButton();
			this.xpButton3 = new Cylerio.NETXP.Controls.XPButton();
			this.label5 = new System.Windows.Forms.Label();
			this.xPanel3.SuspendLayout();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.Dock = System.Windows.Forms.DockStyle.Top;
			this.label1.Font = new System.Drawing.Font("Arial", 15.75F, System.Drawing.FontStyle.Bold);
			this.label1.Size = new System.Drawing.Size(536, 40);
			this.label1.Text = "Choose Systems";
			// 
			// label3
			// 
			this.label3.Dock = System.Windows.Forms.DockStyle.Top;
			this.label3.Size = new System.Drawing.Size(536, 56);
			this.label3.Text = "Check the systems to test. Click Add to add a system by its address and XMark Services password, Configure to choose the tests to run on the selected system. Every checked system needs at least one test. The XMark service must run on each system.";
			// 
			// listView1
			// 
			this.listView1.CheckBoxes = true;
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] { this.columnHeader1, this.columnHeader2 });
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.FullRowSelect = true;
			this.listView1.HideSelection = false;
			this.listView1.MultiSelect = false;
			this.listView1.Name = "listView1";
			this.listView1.View = System.Windows.Forms.View.Details;
			this.listView1.ItemChecked += new System.Windows.Forms.ItemCheckedEventHandler(this.listView1_ItemChecked);
			this.listView1.DoubleClick += new System.EventHandler(this.xpButton3_Click);
			// 
			// columnHeader1
			// 
			this.columnHeader1.Text = "System";
			this.columnHeader1.Width = 160;
			// 
			// columnHeader2
			// 
			this.columnHeader2.Text = "Tests";
			this.columnHeader2.Width = 360;
			// 
			// xPanel3
			// 
			this.xPanel3.Controls.AddRange(new System.Windows.Forms.Control[] { this.xpButton3, this.xpButton2, this.label5, this.xpButton1 });
			this.xPanel3.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.xPanel3.DockPadding.Top = 8;
			this.xPanel3.Size = new System.Drawing.Size(536, 31);
			// 
			// xpButton1
			// 
			this.xpButton1.Dock = System.Windows.Forms.DockStyle.Left;
			this.xpButton1.Name = "xpButton1";
			this.xpButton1.Size = new System.Drawing.Size(104, 23);
			this.xpButton1.Text = "&Add...";
			this.xpButton1.Click += new System.EventHandler(this.xpButton1_Click);
			// 
			// xpButton2
			// 
			this.xpButton2.Dock = System.Windows.Forms.DockStyle.Left;
			this.xpButton2.Name = "xpButton2";
			this.xpButton2.Size = new System.Drawing.Size(104, 23);
			this.xpButton2.Text = "&Remove";
			this.xpButton2.Click += new System.EventHandler(this.xpButton2_Click);
			// 
			// label5
			// 
			this.label5.Dock = System.Windows.Forms.DockStyle.Left;
			this.label5.Size = new System.Drawing.Size(8, 23);
			// 
			// xpButton3
			// 
			this.xpButton3.Dock = System.Windows.Forms.DockStyle.Right;
			this.xpButton3.Name = "xpButton3";
			this.xpButton3.Size = new System.Drawing.Size(120, 23);
			this.xpButton3.Text = "&Configure...";
			this.xpButton3.Click += new System.EventHandler(this.xpButton3_Click);
			// 
			// Systems
			// 
			this.Controls.AddRange(new System.Windows.Forms.Control[] { this.listView1, this.label3, this.label1, this.xPanel3 });
			this.Name = "Systems";
			this.Size = new System.Drawing.Size(568, 304);
			this.Load += new System.EventHandler(this.Systems_Load);
			this.xPanel3.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion

		private static string DataFile(string name)
		{
			// Resolves against the executable's folder, not the current directory, so Data is
			// found wherever the program is started from.
			return Application.StartupPath + "\\Data\\" + name;
		}

		private static DataSet Read(string name)
		{
			DataSet ds = new DataSet();
			// ReadSchema takes the column types from the schema stored in the file, which is what
			// lets Checked and Selected be cast to bool.
			ds.ReadXml(DataFile(name), XmlReadMode.ReadSchema);
			return ds;
		}

		private void Save()
		{
			// WriteSchema keeps that schema in the file, so the next Read gets typed columns
			// again.
			sys.WriteXml(DataFile("SysCfg.xml"), XmlWriteMode.WriteSchema);
			tests.WriteXml(DataFile("TestCfg.xml"), XmlWriteMode.WriteSchema);
		}

		private void Systems_Load(object sender, System.EventArgs e)
		{
			sys = Read("SysCfg.xml");
			tests = Read("TestCfg.xml");
			foreach (DataRow dr in sys.Tables[0].Rows)
				AddItem(dr);
		}

		private void AddItem(DataRow dr)
		{
			ListViewItem i = new ListViewItem(new string[] { dr["Address"].ToString(), "" });
			i.Checked = (bool)dr["Checked"];
			// The row in Tag is how the handlers reach the data behind an item.
			i.Tag = dr;
			listView1.Items.Add(i);
			ShowTests(i);
		}

		private void RemoveTests(string address)
		{
			// Select() returns an array of the rows, so rows can be removed while looping;
			// removing from Rows while enumerating Rows itself would throw.
			foreach (DataRow t in tests.Tables[0].Select())
				if (t["System"].ToString() == address)
					tests.Tables[0].Rows.Remove(t);
		}

		/// <summary>
		/// The selected tests of a system.
		/// </summary>
		private ArrayList Selected(string address)
		{
			ArrayList paths = new ArrayList();
			foreach (DataRow dr in tests.Tables[0].Rows)
				if (dr["System"].ToString() == address && (bool)dr["Selected"])
					paths.Add(dr["Path"].ToString());
			return paths;
		}

		private void ShowTests(ListViewItem i)
		{
			// ToArray(typeof(string)) yields a string[] that Join accepts; paths A/x and B/y show
			// as "A/x, B/y", and no selected tests show as an empty cell.
			i.SubItems[1].Text = string.Join(", ", (string[])Selected(i.Text).ToArray(typeof(string)));
		}

		/// <summary>
		/// True when at least one system is checked and every checked one has a selected test.
		/// </summary>
		public bool IsValid()
		{
			// Example: A checked with two tests and B unchecked give true; a checked C with no
			// tests gives false at once; no checked rows leave any false.
			bool any = false;
			foreach (DataRow dr in sys.Tables[0].Rows)
			{
				if ((bool)dr["Checked"])
				{
					if (Selected(dr["Address"].ToString()).Count == 0)
						return false;
					any = true;
				}
			}
			return any;
		}

		/// <summary>
		/// Lets the systems go when the wizard closes; what was changed is saved already.
		/// </summary>
		public void FreeSystems()
		{
			listView1.Items.Clear();
			// sys is null when Load never ran; tests is read right after it, so the one check
			// covers both.
			if (sys != null)
			{
				sys.Dispose();
				tests.Dispose();
			}
		}

		/// <summary>
		/// Loads the tests of Plugins\Server\Tests into the system's service and keeps their paths
		/// for the configure step. The Testing page runs the tests loaded here.
		/// </summary>
		internal static string[] LoadTests(string address, string password)
		{
			// The URL carries the address, port 7072 and the password as its last segment; the
			// proxy reaches the server on the first call, Initialize.
			PluginManager manager = (PluginManager)Activator.GetObject(typeof(PluginManager), "tcp://" + address + ":7072/XMark/Plugins/Server/Tests/" + password);
			manager.Initialize();
			manager.LoadPlugins("Plugins\\Server\\Tests", false);
			ArrayList paths = new ArrayList();
			foreach (ITest t in manager.Plugins)
			{
				TestInfo inf = t.Info;
				paths.Add(inf.Category + "/" + inf.Name);
			}
			// Each call replaces the address's entry, and the array returned is the one stored, so
			// Configure sees the latest list.
			cache[address] = paths.ToArray(typeof(string));
			return (string[])cache[address];
		}

		/// <summary>
		/// The tests of each system of Data\SysCfg.xml, from its server.
		/// </summary>
		public static void GenerateTestInfoCache()
		{
			// Reads the file afresh instead of using the sys field, so no instance or Load is
			// needed.
			foreach (DataRow dr in Read("SysCfg.xml").Tables[0].Rows)
				LoadTests(dr["Address"].ToString(), dr["Password"].ToString());
		}

		private void listView1_ItemChecked(object sender, System.Windows.Forms.ItemCheckedEventArgs e)
		{
			DataRow dr = (DataRow)e.Item.Tag;
			// Saves only on a real change, so an ItemChecked whose state already matches the row
			// writes nothing.
			if ((bool)dr["Checked"] != e.Item.Checked)
			{
				dr["Checked"] = e.Item.Checked;
				Save();
			}
		}

		/// <summary>
		/// Asks for the system's address, password and tests; false when cancelled.
		/// </summary>
		private bool Configure(DataRow dr)
		{
			SystemConfig f = new SystemConfig();
			string address = dr["Address"].ToString();
			f.Init(address, dr["Password"].ToString(), (string[])cache[address], Selected(address));
			if (f.ShowDialog(this) != DialogResult.OK)
				return false;
			// Tests are removed under the old address before dr takes the new one, so a renamed
			// system keeps no rows under its former name.
			RemoveTests(address);
			dr["Address"] = f.Address;
			dr["Password"] = f.Password;
			foreach (string path in f.Tests)
				tests.Tables[0].Rows.Add(new object[] { f.Address, path, true });
			return true;
		}

		private void xpButton1_Click(object sender, System.EventArgs e)
		{
			// NewRow leaves the row detached, so a cancelled dialog adds nothing to the table or
			// the files.
			DataRow dr = sys.Tables[0].NewRow();
			dr["Address"] = "";
			dr["Password"] = "";
			dr["Checked"] = true;
			if (Configure(dr))
			{
				sys.Tables[0].Rows.Add(dr);
				Save();
				AddItem(dr);
			}
		}

		private void xpButton2_Click(object sender, System.EventArgs e)
		{
			if (listView1.SelectedItems.Count == 0)
				return;
			ListViewItem i = listView1.SelectedItems[0];
			// The item's text matches the row's address, because the Configure button writes it
			// back after each change.
			RemoveTests(i.Text);
			sys.Tables[0].Rows.Remove((DataRow)i.Tag);
			listView1.Items.Remove(i);
			Save();
		}

		private void xpButton3_Click(object sender, System.EventArgs e)
		{
			if (listView1.SelectedItems.Count == 0)
				return;
			ListViewItem i = listView1.SelectedItems[0];
			if (Configure((DataRow)i.Tag))
			{
				Save();
				// The dialog may have changed the address, so the text is refreshed from the row
				// before ShowTests looks the tests up by it.
				i.Text = ((DataRow)i.Tag)["Address"].ToString();
				ShowTests(i);
			}
		}
	}
}
