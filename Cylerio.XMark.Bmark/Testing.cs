/*
 * Runs benchmark tests on remote systems from a wizard page and records the scores. Init lists the
 * checked systems from SysCfg.xml. Selecting a system connects to its PluginManager over .NET
 * Remoting and fills the test list from TestCfg.xml, matching each path to a plugin by
 * "Category/Name". Begin Testing walks every system and every listed test, selecting each system
 * so the selection handler rebuilds its tests, running each one through RunTest, then merging the
 * outcomes into LocalResult.xml through SaveResults. The shared running and machineChange flags
 * decide when the test list may be rebuilt, and WizForm must be set before Init or any button is
 * used.
 */
using System;
using Cylerio.XMark.Plugins;
using System.Threading;
using System.IO;
using System.Diagnostics;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using System.Drawing;
using System.Runtime.Remoting.Messaging;
using Cylerio.NETXP.Controls;

namespace Cylerio.XMark.Bmark
{
	internal partial class Testing : UserControl
	{
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ImageList imageList1;
		private System.Data.DataTable dataTable1;
		private System.Data.DataColumn dataColumn1;
		private System.Data.DataColumn dataColumn2;
		private System.Windows.Forms.Panel xPanel1;
		private System.Windows.Forms.Panel xPanel2;
		private System.Windows.Forms.Label xLabel1;
		private System.Windows.Forms.Label xLabel2;
		private System.Windows.Forms.Panel xPanel3;
		private Cylerio.NETXP.Controls.XPButton xpButton1;
		private System.Windows.Forms.ListView listView1;
		private Cylerio.NETXP.Controls.XPButton xpButton2;
		private System.Windows.Forms.ListView listView2;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ProgressBar progressBar1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ProgressBar progressBar2;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label4;
		private Cylerio.NETXP.Controls.XPButton xpButton3;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.Label label6;
		private System.Data.DataSet Systems;

		/// <summary>
		/// Signature for starting a test asynchronously: takes a duration and returns the score;
		/// TestRunCallback gets it back from the AsyncResult.
		/// </summary>
		private delegate double RunDelegate( int duration );
		/// <summary>
		/// True from Begin Testing until the loop ends or Cancel clears it; the loops, RunTest and
		/// WaitForTest poll it between steps.
		/// </summary>
		private bool running = false;
		/// <summary>
		/// Set by the run loop just before it selects the next system, so the selection handler
		/// rebuilds the test list even while running; cleared once a rebuild starts.
		/// </summary>
		private bool machineChange = false;
		private int currentSystem = 0;
		private int currentTest = 0;
		public Settings Settings;
		public Wizard WizForm;
		/// <summary>
		/// Remoting proxy for the selected system, replaced on every rebuild of the test list.
		/// </summary>
		private PluginManager manager;
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Test now being run; set by RunTest, read by WaitForTest, CheckExceptions, CancelTest and
		/// the Cancel button.
		/// </summary>
		private ITest curtest = null;

		public Testing()
		{
			InitializeComponent();

			this.SetStyle( ControlStyles.DoubleBuffer, true );
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(Testing));
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.label3 = new System.Windows.Forms.Label();
			this.label1 = new System.Windows.Forms.Label();
			this.Systems = new System.Data.DataSet();
			this.dataTable1 = new System.Data.DataTable();
			this.dataColumn1 = new System.Data.DataColumn();
			this.dataColumn2 = new System.Data.DataColumn();
			this.xPanel1 = new System.Windows.Forms.Panel();
			this.listView1 = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.xLabel1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.progressBar1 = new System.Windows.Forms.ProgressBar();
			this.xPanel2 = new System.Windows.Forms.Panel();
			this.listView2 = new System.Windows.Forms.ListView();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.label6 = new System.Windows.Forms.Label();
			this.xLabel2 = new System.Windows.Forms.Label();
			this.label4 = new System.Windows.Forms.Label();
			this.progressBar2 = new System.Windows.Forms.ProgressBar();
			this.xPanel3 = new System.Windows.Forms.Panel();
			this.xpButton3 = new Cylerio.NETXP.Controls.XPButton();
			this.xpButton1 = new Cylerio.NETXP.Controls.XPButton();
			this.label5 = new System.Windows.Forms.Label();
			this.xpButton2 = new Cylerio.NETXP.Controls.XPButton();
			((System.ComponentModel.ISupportInitialize)(this.Systems)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.dataTable1)).BeginInit();
			this.xPanel1.SuspendLayout();
			this.xPanel2.SuspendLayout();
			this.xPanel3.SuspendLayout();
			this.SuspendLayout();
			// 
			// imageList1
			// 
			this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// label3
			// 
			this.label3.Dock = System.Windows.Forms.DockStyle.Top;
			this.label3.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label3.Location = new System.Drawing.Point(16, 56);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(536, 72);
			this.label3.TabIndex = 7;
			this.label3.Text = "To perform tests on the selected systems, click Begin Testing. Click Cancel at any time if you wish to cancel testing. Make sure that all other programs are closed. During testing, no user activity should occur on the systems being tested. Testing progress is shown on this page. When done, click Finish to view results. To view the errors generated by a particular test (indicated with the red X icon in the Selected Tests list), click View Errors after selecting the test from the list.";
			// 
			// label1
			// 
			this.label1.Dock = System.Windows.Forms.DockStyle.Top;
			this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label1.Font = new System.Drawing.Font("Arial", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.label1.Location = new System.Drawing.Point(16, 16);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(536, 40);
			this.label1.TabIndex = 6;
			this.label1.Text = "Performance Testing";
			// 
			// Systems
			// 
			this.Systems.DataSetName = "NewDataSet";
			this.Systems.Locale = new System.Globalization.CultureInfo("en-US");
			this.Systems.Tables.AddRange(new System.Data.DataTable[] {
																														this.dataTable1});
			// 
			// dataTable1
			// 
			this.dataTable1.Columns.AddRange(new System.Data.DataColumn[] {
																																this.dataColumn1,
																																this.dataColumn2});
			this.dataTable1.TableName = "Tree";
			// 
			// dataColumn1
			// 
			this.dataColumn1.ColumnName = "Address";
			// 
			// dataColumn2
			// 
			this.dataColumn2.ColumnName = "Password";
			// 
			// xPanel1
			// 
			this.xPanel1.Controls.AddRange(new System.Windows.Forms.Control[] {
																																					this.listView1,
																																					this.xLabel1,
																																					this.label2,
																																					this.progressBar1});
			this.xPanel1.Dock = System.Windows.Forms.DockStyle.Left;
			this.xPanel1.DockPadding.All = 4;
			this.xPanel1.Location = new System.Drawing.Point(16, 128);
			this.xPanel1.Name = "xPanel1";
			this.xPanel1.Size = new System.Drawing.Size(216, 129);
			this.xPanel1.TabIndex = 8;
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																																	this.columnHeader1});
			this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView1.FullRowSelect = true;
			this.listView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
			this.listView1.HideSelection = false;
			this.listView1.LargeImageList = this.imageList1;
			this.listView1.Location = new System.Drawing.Point(4, 27);
			this.listView1.MultiSelect = false;
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(208, 67);
			this.listView1.SmallImageList = this.imageList1;
			this.listView1.TabIndex = 1;
			this.listView1.View = System.Windows.Forms.View.Details;
			this.listView1.SelectedIndexChanged += new System.EventHandler(this.listView1_SelectedIndexChanged);
			// 
			// columnHeader1
			// 
			this.columnHeader1.Width = 180;
			// 
			// xLabel1
			// 
			this.xLabel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.xLabel1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.xLabel1.Location = new System.Drawing.Point(4, 4);
			this.xLabel1.Name = "xLabel1";
			this.xLabel1.Size = new System.Drawing.Size(208, 23);
			this.xLabel1.TabIndex = 0;
			this.xLabel1.Text = "Selected Systems:";
			// 
			// label2
			// 
			this.label2.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.label2.Location = new System.Drawing.Point(4, 94);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(208, 8);
			this.label2.TabIndex = 3;
			// 
			// progressBar1
			// 
			this.progressBar1.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.progressBar1.Location = new System.Drawing.Point(4, 102);
			this.progressBar1.Name = "progressBar1";
			this.progressBar1.Size = new System.Drawing.Size(208, 23);
			this.progressBar1.TabIndex = 2;
			// 
			// xPanel2
			// 
			this.xPanel2.Controls.AddRange(new System.Windows.Forms.Control[] {
																																					this.listView2,
																																					this.label6,
																																					this.xLabel2,
																																					this.label4,
																																					this.progressBar2});
			this.xPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.xPanel2.DockPadding.All = 4;
			this.xPanel2.Location = new System.Drawing.Point(232, 128);
			this.xPanel2.Name = "xPanel2";
			this.xPanel2.Size = new System.Drawing.Size(320, 129);
			this.xPanel2.TabIndex = 9;
			// 
			// listView2
			// 
			this.listView2.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																																	this.columnHeader2});
			this.listView2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.listView2.FullRowSelect = true;
			this.listView2.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
			this.listView2.HideSelection = false;
			this.listView2.LargeImageList = this.imageList1;
			this.listView2.Location = new System.Drawing.Point(4, 27);
			this.listView2.MultiSelect = false;
			this.listView2.Name = "listView2";
			this.listView2.Size = new System.Drawing.Size(312, 35);
			this.listView2.SmallImageList = this.imageList1;
			this.listView2.TabIndex = 2;
			this.listView2.View = System.Windows.Forms.View.Details;
			this.listView2.SelectedIndexChanged += new System.EventHandler(this.listView2_SelectedIndexChanged);
			// 
			// columnHeader2
			// 
			this.columnHeader2.Width = 260;
			// 
			// label6
			// 
			this.label6.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.label6.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label6.Location = new System.Drawing.Point(4, 62);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(312, 32);
			this.label6.TabIndex = 5;
			this.label6.Visible = false;
			// 
			// xLabel2
			// 
			this.xLabel2.Dock = System.Windows.Forms.DockStyle.Top;
			this.xLabel2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.xLabel2.Location = new System.Drawing.Point(4, 4);
			this.xLabel2.Name = "xLabel2";
			this.xLabel2.Size = new System.Drawing.Size(312, 23);
			this.xLabel2.TabIndex = 1;
			this.xLabel2.Text = "Selected Tests:";
			// 
			// label4
			// 
			this.label4.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.label4.Location = new System.Drawing.Point(4, 94);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(312, 8);
			this.label4.TabIndex = 4;
			// 
			// progressBar2
			// 
			this.progressBar2.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.progressBar2.Location = new System.Drawing.Point(4, 102);
			this.progressBar2.Name = "progressBar2";
			this.progressBar2.Size = new System.Drawing.Size(312, 23);
			this.progressBar2.TabIndex = 3;
			// 
			// xPanel3
			// 
			this.xPanel3.Controls.AddRange(new System.Windows.Forms.Control[] {
																																					this.xpButton3,
																																					this.xpButton1,
																																					this.label5,
																																					this.xpButton2});
			this.xPanel3.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.xPanel3.DockPadding.All = 4;
			this.xPanel3.Location = new System.Drawing.Point(16, 257);
			this.xPanel3.Name = "xPanel3";
			this.xPanel3.Size = new System.Drawing.Size(536, 31);
			this.xPanel3.TabIndex = 10;
			// 
			// xpButton3
			// 
			this.xpButton3.Dock = System.Windows.Forms.DockStyle.Right;
			this.xpButton3.Enabled = false;
			this.xpButton3.Image = ((System.Drawing.Image)(resources.GetObject("xpButton3.Image")));
			this.xpButton3.Location = new System.Drawing.Point(300, 4);
			this.xpButton3.Name = "xpButton3";
			this.xpButton3.Size = new System.Drawing.Size(120, 23);
			this.xpButton3.TabIndex = 1;
			this.xpButton3.Text = "&View Errors";
			this.xpButton3.Click += new System.EventHandler(this.xpButton3_Click);
			// 
			// xpButton1
			// 
			this.xpButton1.Dock = System.Windows.Forms.DockStyle.Left;
			this.xpButton1.Image = ((System.Drawing.Image)(resources.GetObject("xpButton1.Image")));
			this.xpButton1.Location = new System.Drawing.Point(4, 4);
			this.xpButton1.Name = "xpButton1";
			this.xpButton1.Size = new System.Drawing.Size(136, 23);
			this.xpButton1.TabIndex = 0;
			this.xpButton1.Text = "Begin &Testing";
			this.xpButton1.Click += new System.EventHandler(this.xpButton1_Click);
			// 
			// label5
			// 
			this.label5.Dock = System.Windows.Forms.DockStyle.Right;
			this.label5.Location = new System.Drawing.Point(420, 4);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(8, 23);
			this.label5.TabIndex = 3;
			// 
			// xpButton2
			// 
			this.xpButton2.Dock = System.Windows.Forms.DockStyle.Right;
			this.xpButton2.Enabled = false;
			this.xpButton2.Image = ((System.Drawing.Image)(resources.GetObject("xpButton2.Image")));
			this.xpButton2.Location = new System.Drawing.Point(428, 4);
			this.xpButton2.Name = "xpButton2";
			this.xpButton2.Size = new System.Drawing.Size(104, 23);
			this.xpButton2.TabIndex = 2;
			this.xpButton2.Text = "&Cancel";
			this.xpButton2.Click += new System.EventHandler(this.xpButton2_Click);
			// 
			// Testing
			// 
			this.BackColor = System.Drawing.SystemColors.Control;
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																																	this.xPanel2,
																																	this.xPanel1,
																																	this.label3,
																																	this.label1,
																																	this.xPanel3});
			this.DockPadding.All = 16;
			this.Name = "Testing";
			this.Size = new System.Drawing.Size(568, 304);
			((System.ComponentModel.ISupportInitialize)(this.Systems)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.dataTable1)).EndInit();
			this.xPanel1.ResumeLayout(false);
			this.xPanel2.ResumeLayout(false);
			this.xPanel3.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		public void Init()
		{
			// System Settings
			Systems = new DataSet();
			// Replaces the designer-built Systems set; table 0 needs Checked, Address and Password
			// columns, and Checked must parse with bool.Parse or a FormatException escapes Init.
			Systems.ReadXml( Application.StartupPath + "\\Data\\SysCfg.xml" , XmlReadMode.ReadSchema );

			listView1.Items.Clear();
			listView2.Items.Clear();

			foreach( DataRow dr in Systems.Tables[0].Rows )
			{
				if( bool.Parse( dr[ "Checked" ].ToString() ) )
				{
					ListViewItem i = new ListViewItem( dr[ "Address" ].ToString() , 0 );
					// The password text rides in the Tag and becomes the last segment of the
					// remoting URL when the system is selected.
					i.Tag = dr[ "Password" ].ToString();
					listView1.Items.Add( i );
				}
			}

			// Next stays disabled until a run finishes or is cancelled.
			WizForm.NextButton.Enabled = false;
		}

		private void xpButton1_Click(object sender, System.EventArgs e)
		{
			running = true;

			xpButton1.Enabled = false;
			xpButton2.Enabled = true;
			WizForm.LowerPanel.Enabled = false;
			WizForm.ControlBox = false;

			for( int sysIndex = 0 ; sysIndex < listView1.Items.Count ; sysIndex++ )
			{
				if( running )
				{
					// Clearing the selection first fires the handler with nothing selected, which
					// only empties listView2; the selection that follows then rebuilds it for this
					// system.
					machineChange = true;
					currentSystem = sysIndex;
					listView1.SelectedItems.Clear();
					listView1.Items[ currentSystem ].Selected = true;
					progressBar1.Value = 0;
				
					for( int i = 0 ; i < listView2.Items.Count ; i ++ )
					{
						if( running )
						{
							currentTest = i;
							// Cleared again so later selection events during the run leave the
							// test list alone.
							machineChange = false;

							listView2.Items[ currentTest ].Selected = true;
							progressBar2.Value = 0;
							RunTest();

							// Pumps messages so a Cancel click can clear running before the next
							// test.
							Application.DoEvents();
						}

						// Example: with 4 tests, after the second (i = 1) the bar shows 2 * 100 /
						// 4 = 50.
						progressBar1.Value = (i+1) * 100 / listView2.Items.Count;
					}

					// Called even after a cancel; items whose Result is 0 keep their stored
					// values.
					SaveResults( listView1.Items[ currentSystem ].Text );

					Application.DoEvents();
						
				}
			}			

			running = false;

			xpButton1.Enabled = true;
			xpButton2.Enabled = false;
			WizForm.LowerPanel.Enabled = true;
			WizForm.ControlBox = true;
			// Back and the wizard's Cancel stay disabled after a run, so only Next moves on.
			WizForm.BackButton.Enabled = false;
			WizForm.CancelBtn.Enabled = false;
			WizForm.NextButton.Enabled = true;

			listView2.SelectedItems.Clear();
			progressBar1.Value = 0;
			progressBar2.Value = 0;
		}

		private void listView1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// While testing runs, only the run's own change of system lists other tests.
			if( running && !machineChange )
				return;

			listView2.BeginUpdate();
			listView2.Items.Clear();

			Cursor = Cursors.WaitCursor;

			if( listView1.SelectedItems != null && listView1.SelectedItems.Count > 0 )
			{
				if( !running || ( running && machineChange ) )
				{

					machineChange = false;

					string ip = listView1.SelectedItems[ 0 ].Text;
					string pass = listView1.SelectedItems[ 0 ].Tag.ToString();

					// GetObject only builds a proxy; the server is first contacted when
					// manager.Plugins is read below.
					manager = ( PluginManager )Activator.GetObject( typeof( PluginManager ) , "tcp://" + ip + ":7072/XMark/Plugins/Server/Tests/" + pass );


					DataSet cfg = new DataSet();
					cfg.ReadXml( Application.StartupPath + "\\Data\\TestCfg.xml" , XmlReadMode.ReadSchema );

					// Single quotes are doubled for the filter syntax, so an address a'b becomes
					// 'a''b'.
					DataRow[] rows = cfg.Tables[0].Select( "System='" + ip.Replace( "'" , "''" ) + "'" );

					Hashtable testsByPath = new Hashtable();

					foreach( ITest t in manager.Plugins )
					{
						TestInfo inf = t.Info;
						// Hashtable.Add throws on a repeated key, so two plugins with the same
						// category and name end the rebuild with an exception.
						testsByPath.Add( inf.Category + "/" + inf.Name , t );
					}

					foreach( DataRow dr in rows )
					{
						// Only selected rows whose path holds a category separator are listed.
						if( bool.Parse( dr[ "Selected" ].ToString() ) && dr[ "Path" ].ToString().IndexOf( "/" ) != -1 )
						{
							// Create a listview item with that info

							int imageIndex = 1;

							ITest ti = ( ITest )testsByPath[ dr[ "Path" ].ToString() ];

							// A path with no matching plugin, or a test that already has errors,
							// gets image 3, the red X the instructions mention; a null Test stays
							// listed.
							if( ti == null || ti.TestErrors.Count > 0 )
							{
								imageIndex = 3;
							}

							ListViewItem i = new ListViewItem( dr[ "Path" ].ToString() , imageIndex );
							i.Tag = new TestAndResult( );
							( i.Tag as TestAndResult ).Test = ti;

							listView2.Items.Add( i );

						}
					}
				}
			}

			Cursor = Cursors.Default;
			listView2.EndUpdate();
		}

		private void SaveResults( string address )
		{
			DataSet cfg = new DataSet();
			cfg.ReadXml( Application.StartupPath + "\\Data\\LocalSystem.xml" , XmlReadMode.ReadSchema );

			// Without a row in LocalSystem.xml for this address nothing is saved.
			DataRow[] rows = cfg.Tables[0].Select( "URL='" + address.Replace( "'" , "''" ) + "'" );

			if( rows.Length > 0 )
			{
				string systemID = rows[0]["ID"].ToString();

				bool update = false;

				DataSet results = new DataSet();
				results.ReadXml( Application.StartupPath + "\\Data\\LocalResult.xml" , XmlReadMode.ReadSchema );

				int numericSystemID = int.Parse( systemID ) ;

				foreach( ListViewItem li in listView2.Items )
				{
					// Order must match the result table's columns: ID, SystemID, Test, Result,
					// unit, time.
					object[] newrow = new object[ 6 ];

					int id;

					string testName = li.Text.Replace( "'" , "''" );

					if( results.Tables[0].Select( "Test='" + testName + "' AND SystemID=" + systemID ).Length == 0 )
					{

						// New rows get negative IDs one below the lowest: with IDs -1 and -3
						// present the next is -4; with none it is -1.
						if( results.Tables[0].Select( "ID <= -1" , "ID ASC" ).Length > 0 )
						{
							DataRow rid = results.Tables[0].Select( "ID <= -1" , "ID ASC" )[0];
							id = int.Parse( rid["ID"].ToString() ) - 1;
						}
						else
						{
							id = -1;
						}

						update = false;
					}
					else
					{
						// An existing row for this test and system keeps its ID and is overwritten
						// below.
						id = int.Parse( results.Tables[0].Select("Test='" + testName + "' AND SystemID=" + systemID )[0]["ID"].ToString() );
						update = true;
					}

					newrow[0] = id;
					newrow[1] = numericSystemID;
					newrow[2] = li.Text;

					// A zero result counts as error, cancel or not run; the stored score is kept,
					// and when no row exists the failed [0] lookup leaves 0.
					if( li.Tag == null || ( li.Tag as TestAndResult ).Result == 0 )
					{
						// Error, cancelled or not run: the stored result stays
						try
						{
							newrow[3] = double.Parse( results.Tables[0].Select("Test='" + testName + "' AND SystemID=" + systemID )[0]["Result"].ToString() );
						}
						catch( Exception )
						{
							newrow[3] = 0;
						}
					}
					else
					{
						newrow[3] = ( li.Tag as TestAndResult ).Result;
					}

					string unit = "Unknown";

					try
					{
						// SubItems[1] is the unit RunTest adds; items never run have no such
						// subitem, so "Unknown" remains.
						unit = li.SubItems[1].Text;
					}
					catch( Exception )
					{}

					newrow[4] = unit;
					newrow[5] = DateTime.Now;

					if( !update )
					{
						results.Tables[0].Rows.Add( newrow );
					}
					else
					{
						// ItemArray replaces every column of the matched row at once.
						results.Tables[0].Select("ID=" + id )[ 0 ].ItemArray = newrow;
					}

				}

				// Copy keeps the schema; the rows are re-added sorted by SystemID descending and
				// written with the schema for the next ReadXml.
				DataSet ds = results.Copy();
				ds.Tables[0].Rows.Clear();

				DataRow[] orderedRows;

				orderedRows = results.Tables[0].Select( "" , "SystemID DESC" );

				foreach(DataRow row in orderedRows)
				{
					ds.Tables[0].Rows.Add( row.ItemArray );
				}

				ds.WriteXml( Application.StartupPath + "\\Data\\LocalResult.xml" , XmlWriteMode.WriteSchema );
			}
		}

		/// <summary>
		/// A failure to load settings is swallowed so it does not stop the test.
		/// </summary>
		private void LoadCurrentTestSettings()
		{
			try
			{
				curtest.LoadSettings();
			}
			catch(Exception)
			{}
		}

		/// <summary>
		/// Written by TestRunCallback on the thread that completes the async call and read on the
		/// UI thread.
		/// </summary>
		private bool TestFinished = false;
		private double TestResult = 0;
		private Exception TestException = null;

		/// <summary>
		/// One poll step: maps the test's 0-100 progress onto a slice of progressBar2, shows its
		/// status and pumps messages. Example: startPoint 50, delta 25, progress 40 gives 50 + 40 *
		/// 25 / 100 = 60, capped at 100. Returns true once running is false, after cancelling the
		/// test, waiting for it to end and recording the cancel; otherwise false, and the caller
		/// polls again.
		/// </summary>
		private bool WaitForTest( int startPoint , int delta , RunDelegate run , IAsyncResult ar , ref double result )
		{
			int progress = curtest.Progress;
			string status = curtest.Status;

			// A progress of 0 leaves the bar where it was.
			if( progress != 0 )
			{
				int delt = progress * delta / 100;
				int newpoint = startPoint + delt;

				if( newpoint < 100 )
				{	
					progressBar2.Value = newpoint;
				}
				else
				{	
					progressBar2.Value = 100;
				}
			}

			if( status != null )
			{
				label6.Visible = true;
				label6.Text = status;

				label6.Refresh();
				// Needs a selected item in listView2, which the run loop sets before each test.
				listView2.SelectedItems[0].EnsureVisible();

			}
			else
			{
				label6.Visible = false;
				label6.Text = "";

				label6.Refresh();
				listView2.SelectedItems[0].EnsureVisible();
			}

			progressBar2.Refresh();

			Application.DoEvents();
			System.Threading.Thread.Sleep( 50 );

			if( !running )
			{
				curtest.Cancel();

				try
				{
					// EndInvoke blocks until the test call returns; its exception is ignored
					// because the run is being cancelled.
					run.EndInvoke( ar );
				}
				catch(Exception)
				{}

				CancelTest( ref result );

				Application.DoEvents();

				return true;
			}

			return false;
		}

		/// <summary>
		/// Turns an exception captured by TestRunCallback into a critical error on the current
		/// test; TestException is not cleared here.
		/// </summary>
		private void CheckExceptions()
		{
			if( TestException != null )
			{
				Exception ex = TestException;
				Support.Trace.AddException( ex );

				TestError te = new TestError();
				te.Critical = true;
				te.Message = "A generic error occurred running the test.";
				te.Fix = ex.ToString();
				TestInfo info = curtest.Info;
				te.TestPath = info.Category + "/" + info.Name;
				te.When = DateTime.Now;

				curtest.TestErrors.Add( te );

			
			}
		}
			
		/// <summary>
		/// Zeroes the result and adds a cancel error unless one with the same Fix text exists. The
		/// Cancel button has usually added one already, so this keeps a test from listing it twice.
		/// </summary>
		private void CancelTest( ref double result )
		{
			result = 0;

			bool addError = true;

			TestErrorCollection tec = curtest.TestErrors;

			foreach( TestError te in tec )
			{
				if( te.Fix.Equals( "This error occurred because the user cancelled this test. It is nothing to be worried about." ) )
				{
					addError = false;
				}
			}

			if( addError )
			{
				TestError te = new TestError();
				te.Critical = false;
				te.Fix = "This error occurred because the user cancelled this test. It is nothing to be worried about.";
				te.Message = "Test cancelled by user.";
				TestInfo info = curtest.Info;
				te.TestPath = info.Category + "/" + info.Name;
				te.When = DateTime.Now;

				curtest.TestErrors.Add( te );
			}

		}

		/// <summary>
		/// Marks the item running (image 2), then image 4 for a nonzero mean or 3 for zero. Any
		/// exception sets the result to 0 and records a critical error with the stack trace; the
		/// inner try covers a null test.
		/// </summary>
		private void RunTest()
		{
			if( running )
			{
				listView2.Items[ currentTest ].ImageIndex = 2;

				try
				{
					// LoadSettings

					curtest = ( listView2.Items[ currentTest ].Tag as TestAndResult ).Test;

					double sum = 0 , mean = 0;

					LoadCurrentTestSettings();

					DoRunTest( ref mean , ref sum );

					if( mean != 0 )
					{
						listView2.Items[ currentTest ].ImageIndex = 4;
					}
					else
					{
						listView2.Items[ currentTest ].ImageIndex = 3;
					}

					( listView2.Items[ currentTest ].Tag as TestAndResult ).Result = mean;
					// Index 1 of the subitems, read by SaveResults as the unit.
					listView2.Items[ currentTest ].SubItems.Add( curtest.Info.Unit );

					label6.Visible = false;
					label6.Text = "";

					Application.DoEvents();

				}
				catch(Exception ex)
				{
					( listView2.Items[ currentTest ].Tag as TestAndResult ).Result = 0;
					listView2.Items[ currentTest ].ImageIndex = 3;

					label6.Visible = false;
					label6.Text = "";

					Support.Trace.AddException( ex );

					try
					{
						TestError te = new TestError();
						te.Critical = true;
						te.Fix = ex.StackTrace;
						te.Message = ex.Message;
						TestInfo info = curtest.Info;
						te.TestPath = info.Category + "/" + info.Name;
						te.When = DateTime.Now;

						curtest.TestErrors.Add( te );
					}
					catch(Exception)
					{}
				}
			}
		}

		/// <summary>
		/// Runs when the async call completes; EndInvoke rethrows the test's exception, which is
		/// kept in TestException, while a normal return clears it.
		/// </summary>
		private void TestRunCallback( IAsyncResult ar )
		{
			TestFinished = true;

			AsyncResult r = ar as AsyncResult;
			RunDelegate del = ( RunDelegate )r.AsyncDelegate;

			try
			{
				TestResult = del.EndInvoke( ar );
			}
			catch(Exception e)
			{
				TestException = e;
				return;
			}

			TestException = null;
		}

		/// <summary>
		/// View Errors is enabled only when idle and the selected test has errors; the Tag carries
		/// that collection to xpButton3_Click.
		/// </summary>
		private void listView2_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			xpButton3.Tag = null;
			xpButton3.Enabled = false;

			if( running )
				return;

			if( listView2.SelectedItems == null || listView2.SelectedItems.Count <= 0 )
				return;

			if( listView2.SelectedItems[ 0 ].Tag == null )
				return;

			ITest t = ( listView2.SelectedItems[ 0 ].Tag as TestAndResult ).Test;

			if( t == null )
				return;

			TestErrorCollection tec = t.TestErrors;

			if( tec != null )
			{
				if( tec.Count > 0 )
				{
					xpButton3.Enabled = true;
					xpButton3.Tag = tec;
				}
			}
		}

		/// <summary>
		/// Records a cancel on the current test, then clears running so the loops and WaitForTest
		/// stop at their next check; the controls are reset as at the end of a run.
		/// </summary>
		private void xpButton2_Click(object sender, System.EventArgs e)
		{
			if( curtest != null )
			{
				TestError te = new TestError();
				te.Critical = false;
				te.Fix = "This error occurred because the user cancelled this test. It is nothing to be worried about.";
				te.Message = "Test cancelled by user.";
				TestInfo info = curtest.Info;
				te.TestPath = info.Category + "/" + info.Name;
				te.When = DateTime.Now;

				curtest.TestErrors.Add( te );
			}

			running = false;

			xpButton1.Enabled = true;
			xpButton2.Enabled = false;
			WizForm.LowerPanel.Enabled = true;
			WizForm.ControlBox = true;
			WizForm.BackButton.Enabled = false;
			WizForm.CancelBtn.Enabled = false;
			WizForm.NextButton.Enabled = true;

			listView2.SelectedItems.Clear();
			progressBar1.Value = 0;
			progressBar2.Value = 0;
		}

		/// <summary>
		/// Switches only the visible label and button texts.
		/// </summary>
		public void ToLatin()
		{
			label1.Text = "Proba Velocitatis";
			label3.Text = "Ut faciatis probas systematibus selectis, pressate Incipe Probas. Pressate Cancella a aliquod tempore si vultis cancellare probam. Comperite quod omnes alii programmates sint clusi. Durans probam, nulla activitas moderatoris debet occurrere in systematibus quibus probati sunt. Progressus probae apparet in hac pagina. Cum terminatur, pressate Termina ut videatis resultatum. Ut videatis errores quas creatae sunt per probam particularem (indicatae cum icona rubra X in lista probarum selectarum), pressate Vide Errores postquam seligatis probam e lista.";
			xLabel1.Text = "Systemates Selecti";
			xLabel2.Text = "Probae Selectae";
			xpButton1.Text = "Incipe &Probas";
			xpButton2.Text = "&Cancella";
			xpButton3.Text = "&Vide Errores";
		}

		/// <summary>
		/// Shows the error collection stored in the Tag in a modal dialog.
		/// </summary>
		private void xpButton3_Click(object sender, EventArgs e)
		{
			if( xpButton3.Tag != null && xpButton3.Tag is TestErrorCollection )
			{
				Errors err = new Errors();
				err.Init( xpButton3.Tag as TestErrorCollection );
				err.ShowDialog( this );
			}
		}
	}
}
