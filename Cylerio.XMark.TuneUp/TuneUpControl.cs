/*
 * Provides a Windows Forms panel that connects over .NET remoting to a plugin server on a chosen
 * host and lists each supported tune-up plugin in a two-level checkbox tree grouped by category.
 * Users can edit, reload, reset, apply, back up and preset the plugin configurations from it.
 * ReloadAll builds the remote PluginManager proxy and fills the tree, and each tweak node's Tag
 * holds its ITuneUp object; every later action walks the category and tweak nodes and acts on the
 * checked ones. Plugin errors collect in each tune's TuneUpErrors list and are shown in an Errors
 * dialog after each step. Reports are built from the checked nodes, written under Reports\Tune as
 * XML or text, and shown in the host form's web browser. Callers set mainForm, and optionally
 * address and password, before the control loads and Preload runs.
 */
namespace Cylerio.XMark.TuneUp
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Windows.Forms; 

	/// <summary>
	/// User control hosted by the main form through mainForm; task-pane links on the left drive the
	/// actions, and the tree plus property grid on the right show and edit the plugin
	/// configurations.
	/// </summary>
	internal class TuneUpControl : System.Windows.Forms.UserControl
	{
		private System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.ToolTip toolTip1;

		/// <summary>
		/// Top-level nodes are categories whose Tag is null; their children are tweaks whose Tag is
		/// the ITuneUp plugin, and most handlers rely on exactly this two-level shape.
		/// </summary>
		private Cylerio.NETXP.Controls.TreeViewEx treeView1;

		private Cylerio.NETXP.Controls.XPLink xpLink2;
		private Cylerio.NETXP.Controls.XPLink xpLink1;

		private Cylerio.NETXP.Controls.XPTaskPaneGroup xpTaskPaneGroup1;

		private Cylerio.NETXP.Controls.XPTaskPaneGroup xpTaskPaneGroup3;

		private Cylerio.NETXP.Controls.XPLink xpLink4;

		private Cylerio.NETXP.Controls.XPLink xpLink6;
		private Cylerio.NETXP.Controls.XPLink xpLink5;
		private Cylerio.NETXP.Controls.XPTaskPane xpTaskPane1;
		private Cylerio.NETXP.Controls.XPLink xpLink8;
		private Cylerio.NETXP.Controls.XPLink xpLink9;

		private Cylerio.NETXP.Controls.XPTaskPaneGroup xpTaskPaneGroup2;
		
		private Cylerio.NETXP.Controls.XPLink xpLink3;

		private Cylerio.NETXP.Controls.XPLink xpLink10;

		private Cylerio.NETXP.Controls.XPLink xpLink11;

		private Cylerio.NETXP.Controls.XPLink xpLink12;

		private Cylerio.NETXP.Controls.XPLink xpLink13;
		private System.Windows.Forms.Panel panel5;
		private System.Windows.Forms.Panel panel3;
		private System.Windows.Forms.PropertyGrid propertyGrid1;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Splitter splitter1;
		private System.Windows.Forms.Panel panel2;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label7;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.ProgressBar progressBar1;
		private System.Windows.Forms.ContextMenu contextMenu1;
		private System.Windows.Forms.MenuItem menuItem1;
		private System.Windows.Forms.MenuItem menuItem2;
		private System.Windows.Forms.MenuItem menuItem3;

		private System.Windows.Forms.Splitter splitter2;
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Remoting proxy to the server's plugin manager; it is replaced on each ReloadAll and
		/// released by Connect To before reconnecting.
		/// </summary>
		private Cylerio.XMark.Plugins.PluginManager manager;
		/// <summary>
		/// loaded and loading together keep Preload from starting a load while one is running
		/// (DoEvents calls can re-enter) and from repeating a finished one.
		/// </summary>
		private bool loaded = false;
		/// <summary>
		/// A null address makes ReloadAll connect to the local host using the password stored in
		/// Password.xml; Connect To fills both from the Login dialog, with the password already
		/// passed through AlphaEncode.
		/// </summary>
		public string address = null, password = null;
		/// <summary>
		/// Host form used for license details, error handling, DPI, the tab control and the web
		/// browser; it must be set before the control's Load event fires.
		/// </summary>
		public Cylerio.XMark.Plugins.IMainForm mainForm = null;
		/// <summary>
		/// Path of the report that View and Copy act on; null means no report is known, and
		/// ReloadAll resets it to null.
		/// </summary>
		private string lastReportFile = null;
		private bool loading = false;

		public TuneUpControl()
		{
			//
			// Required for Windows.Forms Class Composition Designer support
			//
			InitializeComponent();

			// CreateDirectory does nothing when the folder already exists, and any failure is
			// ignored, so construction never fails on these three folders.
			try
			{
				System.IO.Directory.CreateDirectory(System.Windows.Forms.Application.StartupPath + "\\Tune");
			}
			catch (System.Exception)
			{
			}

			try
			{
				System.IO.Directory.CreateDirectory(System.Windows.Forms.Application.StartupPath + "\\Tune\\Backups");
			}
			catch (System.Exception)
			{
			}

			try
			{
				System.IO.Directory.CreateDirectory(System.Windows.Forms.Application.StartupPath + "\\Tune\\Presets");
			}
			catch (System.Exception)
			{
			}
		}

		#region Component Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(TuneUpControl));
			imageList1 = new System.Windows.Forms.ImageList(components);
			xpTaskPane1 = new Cylerio.NETXP.Controls.XPTaskPane();
			xpTaskPaneGroup3 = new Cylerio.NETXP.Controls.XPTaskPaneGroup();
			xpLink6 = new Cylerio.NETXP.Controls.XPLink();
			xpLink5 = new Cylerio.NETXP.Controls.XPLink();
			xpLink4 = new Cylerio.NETXP.Controls.XPLink();
			xpTaskPaneGroup2 = new Cylerio.NETXP.Controls.XPTaskPaneGroup();
			xpLink13 = new Cylerio.NETXP.Controls.XPLink();
			xpLink3 = new Cylerio.NETXP.Controls.XPLink();
			xpLink12 = new Cylerio.NETXP.Controls.XPLink();
			xpLink8 = new Cylerio.NETXP.Controls.XPLink();
			xpTaskPaneGroup1 = new Cylerio.NETXP.Controls.XPTaskPaneGroup();
			xpLink11 = new Cylerio.NETXP.Controls.XPLink();
			xpLink10 = new Cylerio.NETXP.Controls.XPLink();
			xpLink9 = new Cylerio.NETXP.Controls.XPLink();
			xpLink2 = new Cylerio.NETXP.Controls.XPLink();
			xpLink1 = new Cylerio.NETXP.Controls.XPLink();
			panel5 = new System.Windows.Forms.Panel();
			panel3 = new System.Windows.Forms.Panel();
			propertyGrid1 = new System.Windows.Forms.PropertyGrid();
			label3 = new System.Windows.Forms.Label();
			splitter1 = new System.Windows.Forms.Splitter();
			panel2 = new System.Windows.Forms.Panel();
			treeView1 = new Cylerio.NETXP.Controls.TreeViewEx();
			label2 = new System.Windows.Forms.Label();
			panel1 = new System.Windows.Forms.Panel();
			label1 = new System.Windows.Forms.Label();
			label7 = new System.Windows.Forms.Label();
			label5 = new System.Windows.Forms.Label();
			progressBar1 = new System.Windows.Forms.ProgressBar();
			toolTip1 = new System.Windows.Forms.ToolTip(components);
			splitter2 = new System.Windows.Forms.Splitter();
			contextMenu1 = new System.Windows.Forms.ContextMenu();
			menuItem1 = new System.Windows.Forms.MenuItem();
			menuItem2 = new System.Windows.Forms.MenuItem();
			menuItem3 = new System.Windows.Forms.MenuItem();
			xpTaskPane1.SuspendLayout();
			xpTaskPaneGroup3.SuspendLayout();
			xpTaskPaneGroup2.SuspendLayout();
			xpTaskPaneGroup1.SuspendLayout();
			panel5.SuspendLayout();
			panel3.SuspendLayout();
			panel2.SuspendLayout();
			panel1.SuspendLayout();
			SuspendLayout();
			// 
			// imageList1
			// 
			imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			imageList1.ImageSize = new System.Drawing.Size(16, 16);
			imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
			imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// xpTaskPane1
			// 
			xpTaskPane1.AutoScroll = true;
			xpTaskPane1.Controls.Add(xpTaskPaneGroup3);
			xpTaskPane1.Controls.Add(xpTaskPaneGroup2);
			xpTaskPane1.Controls.Add(xpTaskPaneGroup1);
			xpTaskPane1.Dock = System.Windows.Forms.DockStyle.Left;
			xpTaskPane1.Location = new System.Drawing.Point(0, 0);
			xpTaskPane1.Name = "xpTaskPane1";
			xpTaskPane1.Size = new System.Drawing.Size(208, 600);
			xpTaskPane1.TabIndex = 9;
			xpTaskPane1.Text = "xpTaskPane1";
			// 
			// xpTaskPaneGroup3
			// 
			xpTaskPaneGroup3.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpTaskPaneGroup3.Controls.Add(xpLink6);
			xpTaskPaneGroup3.Controls.Add(xpLink5);
			xpTaskPaneGroup3.Controls.Add(xpLink4);
			xpTaskPaneGroup3.Image = ((System.Drawing.Image)(resources.GetObject("xpTaskPaneGroup3.Image")));
			xpTaskPaneGroup3.Location = new System.Drawing.Point(16, 328);
			xpTaskPaneGroup3.Name = "xpTaskPaneGroup3";
			xpTaskPaneGroup3.Size = new System.Drawing.Size(176, 104);
			xpTaskPaneGroup3.TabIndex = 2;
			xpTaskPaneGroup3.Text = "Reporting";
			xpTaskPaneGroup3.TitleText = "Reporting";
			// 
			// xpLink6
			// 
			xpLink6.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink6.BackColor = System.Drawing.Color.Transparent;
			xpLink6.Image = ((System.Drawing.Image)(resources.GetObject("xpLink6.Image")));
			xpLink6.Location = new System.Drawing.Point(8, 80);
			xpLink6.Name = "xpLink6";
			xpLink6.Size = new System.Drawing.Size(152, 16);
			xpLink6.TabIndex = 3;
			xpLink6.Text = "Copy Report...";
			xpLink6.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink6_LinkClicked);
			// 
			// xpLink5
			// 
			xpLink5.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink5.BackColor = System.Drawing.Color.Transparent;
			xpLink5.Image = ((System.Drawing.Image)(resources.GetObject("xpLink5.Image")));
			xpLink5.Location = new System.Drawing.Point(8, 56);
			xpLink5.Name = "xpLink5";
			xpLink5.Size = new System.Drawing.Size(152, 16);
			xpLink5.TabIndex = 2;
			xpLink5.Text = "View Report";
			xpLink5.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink5_LinkClicked);
			// 
			// xpLink4
			// 
			xpLink4.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink4.BackColor = System.Drawing.Color.Transparent;
			xpLink4.Image = ((System.Drawing.Image)(resources.GetObject("xpLink4.Image")));
			xpLink4.Location = new System.Drawing.Point(8, 32);
			xpLink4.Name = "xpLink4";
			xpLink4.Size = new System.Drawing.Size(152, 16);
			xpLink4.TabIndex = 1;
			xpLink4.Text = "Generate Report...";
			xpLink4.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink4_LinkClicked);
			// 
			// xpTaskPaneGroup2
			// 
			xpTaskPaneGroup2.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpTaskPaneGroup2.Controls.Add(xpLink13);
			xpTaskPaneGroup2.Controls.Add(xpLink3);
			xpTaskPaneGroup2.Controls.Add(xpLink12);
			xpTaskPaneGroup2.Controls.Add(xpLink8);
			xpTaskPaneGroup2.Image = ((System.Drawing.Image)(resources.GetObject("xpTaskPaneGroup2.Image")));
			xpTaskPaneGroup2.Location = new System.Drawing.Point(16, 184);
			xpTaskPaneGroup2.Name = "xpTaskPaneGroup2";
			xpTaskPaneGroup2.Size = new System.Drawing.Size(176, 128);
			xpTaskPaneGroup2.TabIndex = 1;
			xpTaskPaneGroup2.Text = "Other Tasks";
			xpTaskPaneGroup2.TitleText = "Other Tasks";
			// 
			// xpLink13
			// 
			xpLink13.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink13.BackColor = System.Drawing.Color.Transparent;
			xpLink13.Image = ((System.Drawing.Image)(resources.GetObject("xpLink13.Image")));
			xpLink13.Location = new System.Drawing.Point(8, 56);
			xpLink13.Name = "xpLink13";
			xpLink13.Size = new System.Drawing.Size(152, 16);
			xpLink13.TabIndex = 2;
			xpLink13.Text = "Reload Tree";
			xpLink13.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink13_LinkClicked);
			// 
			// xpLink3
			// 
			xpLink3.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink3.BackColor = System.Drawing.Color.Transparent;
			xpLink3.Image = ((System.Drawing.Image)(resources.GetObject("xpLink3.Image")));
			xpLink3.Location = new System.Drawing.Point(8, 32);
			xpLink3.Name = "xpLink3";
			xpLink3.Size = new System.Drawing.Size(152, 16);
			xpLink3.TabIndex = 1;
			xpLink3.Text = "Connect To...";
			xpLink3.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink3_LinkClicked);
			// 
			// xpLink12
			// 
			xpLink12.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink12.BackColor = System.Drawing.Color.Transparent;
			xpLink12.Image = ((System.Drawing.Image)(resources.GetObject("xpLink12.Image")));
			xpLink12.Location = new System.Drawing.Point(8, 104);
			xpLink12.Name = "xpLink12";
			xpLink12.Size = new System.Drawing.Size(152, 16);
			xpLink12.TabIndex = 7;
			xpLink12.Text = "Manage Presets...";
			xpLink12.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink12_LinkClicked);
			// 
			// xpLink8
			// 
			xpLink8.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink8.BackColor = System.Drawing.Color.Transparent;
			xpLink8.Image = ((System.Drawing.Image)(resources.GetObject("xpLink8.Image")));
			xpLink8.Location = new System.Drawing.Point(8, 80);
			xpLink8.Name = "xpLink8";
			xpLink8.Size = new System.Drawing.Size(152, 16);
			xpLink8.TabIndex = 3;
			xpLink8.Text = "Restore Backup...";
			xpLink8.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink8_LinkClicked);
			// 
			// xpTaskPaneGroup1
			// 
			xpTaskPaneGroup1.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpTaskPaneGroup1.Controls.Add(xpLink11);
			xpTaskPaneGroup1.Controls.Add(xpLink10);
			xpTaskPaneGroup1.Controls.Add(xpLink9);
			xpTaskPaneGroup1.Controls.Add(xpLink2);
			xpTaskPaneGroup1.Controls.Add(xpLink1);
			xpTaskPaneGroup1.Image = ((System.Drawing.Image)(resources.GetObject("xpTaskPaneGroup1.Image")));
			xpTaskPaneGroup1.Location = new System.Drawing.Point(16, 16);
			xpTaskPaneGroup1.Name = "xpTaskPaneGroup1";
			xpTaskPaneGroup1.Size = new System.Drawing.Size(176, 152);
			xpTaskPaneGroup1.SpecialTasks = true;
			xpTaskPaneGroup1.TabIndex = 0;
			xpTaskPaneGroup1.Text = "Selected Items";
			xpTaskPaneGroup1.TitleText = "Selected Items";
			// 
			// xpLink11
			// 
			xpLink11.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink11.BackColor = System.Drawing.Color.Transparent;
			xpLink11.Image = ((System.Drawing.Image)(resources.GetObject("xpLink11.Image")));
			xpLink11.Location = new System.Drawing.Point(8, 128);
			xpLink11.Name = "xpLink11";
			xpLink11.Size = new System.Drawing.Size(152, 16);
			xpLink11.TabIndex = 6;
			xpLink11.Text = "Save As Preset...";
			xpLink11.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink11_LinkClicked);
			// 
			// xpLink10
			// 
			xpLink10.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink10.BackColor = System.Drawing.Color.Transparent;
			xpLink10.Image = ((System.Drawing.Image)(resources.GetObject("xpLink10.Image")));
			xpLink10.Location = new System.Drawing.Point(8, 104);
			xpLink10.Name = "xpLink10";
			xpLink10.Size = new System.Drawing.Size(152, 16);
			xpLink10.TabIndex = 5;
			xpLink10.Text = "Load Best Settings...";
			xpLink10.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink10_LinkClicked);
			// 
			// xpLink9
			// 
			xpLink9.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink9.BackColor = System.Drawing.Color.Transparent;
			xpLink9.Image = ((System.Drawing.Image)(resources.GetObject("xpLink9.Image")));
			xpLink9.Location = new System.Drawing.Point(8, 80);
			xpLink9.Name = "xpLink9";
			xpLink9.Size = new System.Drawing.Size(152, 16);
			xpLink9.TabIndex = 4;
			xpLink9.Text = "Reset Defaults";
			xpLink9.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink9_LinkClicked);
			// 
			// xpLink2
			// 
			xpLink2.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink2.BackColor = System.Drawing.Color.Transparent;
			xpLink2.Image = ((System.Drawing.Image)(resources.GetObject("xpLink2.Image")));
			xpLink2.Location = new System.Drawing.Point(8, 56);
			xpLink2.Name = "xpLink2";
			xpLink2.Size = new System.Drawing.Size(152, 16);
			xpLink2.TabIndex = 2;
			xpLink2.Text = "Apply Settings";
			xpLink2.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink2_LinkClicked);
			// 
			// xpLink1
			// 
			xpLink1.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right;
			xpLink1.BackColor = System.Drawing.Color.Transparent;
			xpLink1.Image = ((System.Drawing.Image)(resources.GetObject("xpLink1.Image")));
			xpLink1.Location = new System.Drawing.Point(8, 32);
			xpLink1.Name = "xpLink1";
			xpLink1.Size = new System.Drawing.Size(152, 16);
			xpLink1.TabIndex = 1;
			xpLink1.Text = "Reload Settings";
			xpLink1.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.xpLink1_LinkClicked);
			// 
			// panel5
			// 
			panel5.Controls.Add(panel3);
			panel5.Controls.Add(splitter1);
			panel5.Controls.Add(panel2);
			panel5.Controls.Add(panel1);
			panel5.Controls.Add(label7);
			panel5.Controls.Add(label5);
			panel5.Controls.Add(progressBar1);
			panel5.Dock = System.Windows.Forms.DockStyle.Fill;
			panel5.DockPadding.All = 8;
			panel5.Location = new System.Drawing.Point(208, 0);
			panel5.Name = "panel5";
			panel5.Size = new System.Drawing.Size(512, 600);
			panel5.TabIndex = 10;
			// 
			// panel3
			// 
			panel3.Controls.Add(propertyGrid1);
			panel3.Controls.Add(label3);
			panel3.Dock = System.Windows.Forms.DockStyle.Fill;
			panel3.Location = new System.Drawing.Point(251, 40);
			panel3.Name = "panel3";
			panel3.Size = new System.Drawing.Size(253, 498);
			panel3.TabIndex = 2;
			// 
			// propertyGrid1
			// 
			propertyGrid1.CommandsVisibleIfAvailable = true;
			propertyGrid1.Dock = System.Windows.Forms.DockStyle.Fill;
			propertyGrid1.LargeButtons = false;
			propertyGrid1.LineColor = System.Drawing.SystemColors.Control;
			propertyGrid1.Location = new System.Drawing.Point(0, 23);
			propertyGrid1.Name = "propertyGrid1";
			propertyGrid1.Size = new System.Drawing.Size(253, 475);
			propertyGrid1.TabIndex = 2;
			propertyGrid1.Text = "propertyGrid1";
			propertyGrid1.ViewBackColor = System.Drawing.SystemColors.Window;
			propertyGrid1.ViewForeColor = System.Drawing.SystemColors.WindowText;
			// 
			// label3
			// 
			label3.Dock = System.Windows.Forms.DockStyle.Top;
			label3.FlatStyle = System.Windows.Forms.FlatStyle.System;
			label3.Location = new System.Drawing.Point(0, 0);
			label3.Name = "label3";
			label3.Size = new System.Drawing.Size(253, 23);
			label3.TabIndex = 1;
			label3.Text = "Configuration:";
			// 
			// splitter1
			// 
			splitter1.Location = new System.Drawing.Point(248, 40);
			splitter1.Name = "splitter1";
			splitter1.Size = new System.Drawing.Size(3, 498);
			splitter1.TabIndex = 3;
			splitter1.TabStop = false;
			// 
			// panel2
			// 
			panel2.Controls.Add(treeView1);
			panel2.Controls.Add(label2);
			panel2.Dock = System.Windows.Forms.DockStyle.Left;
			panel2.Location = new System.Drawing.Point(8, 40);
			panel2.Name = "panel2";
			panel2.Size = new System.Drawing.Size(240, 498);
			panel2.TabIndex = 1;
			// 
			// treeView1
			// 
			treeView1.CheckBoxes = true;
			treeView1.Dock = System.Windows.Forms.DockStyle.Fill;
			treeView1.HideSelection = false;
			treeView1.ImageIndex = 1;
			treeView1.ImageList = imageList1;
			treeView1.Indent = 19;
			treeView1.Location = new System.Drawing.Point(0, 23);
			treeView1.Name = "treeView1";
			treeView1.PathSeparator = "/";
			treeView1.SelectedImageIndex = 1;
			treeView1.Size = new System.Drawing.Size(240, 475);
			treeView1.Sorted = true;
			treeView1.TabIndex = 1;
			treeView1.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeView1_AfterSelect);
			treeView1.DoubleClick += new System.EventHandler(this.treeView1_DoubleClick);
			// 
			// label2
			// 
			label2.Dock = System.Windows.Forms.DockStyle.Top;
			label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			label2.Location = new System.Drawing.Point(0, 0);
			label2.Name = "label2";
			label2.Size = new System.Drawing.Size(240, 23);
			label2.TabIndex = 0;
			label2.Text = "Optimizations:";
			// 
			// panel1
			// 
			panel1.Controls.Add(label1);
			panel1.Dock = System.Windows.Forms.DockStyle.Top;
			panel1.Location = new System.Drawing.Point(8, 8);
			panel1.Name = "panel1";
			panel1.Size = new System.Drawing.Size(496, 32);
			panel1.TabIndex = 0;
			// 
			// label1
			// 
			label1.Dock = System.Windows.Forms.DockStyle.Fill;
			label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			label1.Font = new System.Drawing.Font("Arial", 12f, FontStyle.Bold, GraphicsUnit.Point, ((System.Byte)(0)));
			label1.Location = new System.Drawing.Point(0, 0);
			label1.Name = "label1";
			label1.Size = new System.Drawing.Size(496, 32);
			label1.TabIndex = 0;
			label1.Text = "System Tune-Up";
			// 
			// label7
			// 
			label7.Dock = System.Windows.Forms.DockStyle.Bottom;
			label7.FlatStyle = System.Windows.Forms.FlatStyle.System;
			label7.Location = new System.Drawing.Point(8, 538);
			label7.Name = "label7";
			label7.Size = new System.Drawing.Size(496, 8);
			label7.TabIndex = 8;
			// 
			// label5
			// 
			label5.Dock = System.Windows.Forms.DockStyle.Bottom;
			label5.FlatStyle = System.Windows.Forms.FlatStyle.System;
			label5.Location = new System.Drawing.Point(8, 546);
			label5.Name = "label5";
			label5.Size = new System.Drawing.Size(496, 23);
			label5.TabIndex = 6;
			label5.Text = "Ready.";
			// 
			// progressBar1
			// 
			progressBar1.Dock = System.Windows.Forms.DockStyle.Bottom;
			progressBar1.Location = new System.Drawing.Point(8, 569);
			progressBar1.Name = "progressBar1";
			progressBar1.Size = new System.Drawing.Size(496, 23);
			progressBar1.TabIndex = 7;
			// 
			// splitter2
			// 
			splitter2.Location = new System.Drawing.Point(208, 0);
			splitter2.MinSize = 168;
			splitter2.Name = "splitter2";
			splitter2.Size = new System.Drawing.Size(3, 600);
			splitter2.TabIndex = 11;
			splitter2.TabStop = false;
			// 
			// contextMenu1
			// 
			contextMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					menuItem1,
																					menuItem2,
																					menuItem3});
			// 
			// menuItem1
			// 
			menuItem1.Index = 0;
			menuItem1.Text = "Best &Quality";
			menuItem1.Click += new System.EventHandler(this.menuItem1_Click);
			// 
			// menuItem2
			// 
			menuItem2.Index = 1;
			menuItem2.Text = "Best &Speed";
			menuItem2.Click += new System.EventHandler(this.menuItem2_Click);
			// 
			// menuItem3
			// 
			menuItem3.Index = 2;
			menuItem3.Text = "Best of Both &Worlds";
			menuItem3.Click += new System.EventHandler(this.menuItem3_Click);
			// 
			// TuneUpControl
			// 
			Controls.Add(splitter2);
			Controls.Add(panel5);
			Controls.Add(xpTaskPane1);
			Name = "TuneUpControl";
			Size = new System.Drawing.Size(720, 600);
			Load += new System.EventHandler(this.TuneUpControl_Load);
			xpTaskPane1.ResumeLayout(false);
			xpTaskPaneGroup3.ResumeLayout(false);
			xpTaskPaneGroup2.ResumeLayout(false);
			xpTaskPaneGroup1.ResumeLayout(false);
			panel5.ResumeLayout(false);
			panel3.ResumeLayout(false);
			panel2.ResumeLayout(false);
			panel1.ResumeLayout(false);
			ResumeLayout(false);
		}

		#endregion

		/// <summary>
		/// Runs the plugin's Load and turns any exception into a TuneUpError tagged with the
		/// "Category/Name" path, so callers see failures through TuneUpErrors instead of catching
		/// them.
		/// </summary>
		private void ReloadData(Cylerio.XMark.Plugins.ITuneUp tune)
		{
			try
			{
				tune.Load();
			}
			catch (System.Exception e)
			{
				tune.TuneUpErrors.Add(new Cylerio.XMark.Plugins.TuneUpError(e.Message, tune.Category + "/" + tune.Name, e.ToString(), System.DateTime.Now, true));
			}
		}

		/// <summary>
		/// Builds the tree from manager.Plugins: for each plugin it reports progress, loads
		/// supported plugins, shows their load errors, then finds or creates the category node by
		/// exact text and adds a checked tweak node tagged with the plugin.
		/// </summary>
		private void LoadInfo()
		{
			int i = 0;
			Cylerio.XMark.Plugins.PluginInfo info;
			Cylerio.XMark.Plugins.ITuneUp tune;
			Errors errs;
			TreeNode cat;
			bool isNew;
			TreeNode tn;
			foreach (Cylerio.XMark.Plugins.IPlugin plugin in manager.Plugins)
			{				
				plugin.GetPluginInfo(out info);
				label5.Text = "Loading " + info.Name + "...";
				label5.Refresh();
				// Progress moves from 10 toward 95 by plugin index; with 4 plugins, i = 0..3 gives
				// 10, 31, 52 and 73, since i * 85 is divided by the count in integer arithmetic.
				progressBar1.Value = 10 + i * 85 / manager.Plugins.Count;
				progressBar1.Refresh();
				System.Windows.Forms.Application.DoEvents();
				// Every plugin from this manager is cast straight to ITuneUp, so a plugin that
				// does not implement it throws here.
				tune = (Cylerio.XMark.Plugins.ITuneUp)plugin;
				// Unsupported plugins get no node, but i still advances below so the progress
				// spacing stays tied to the full plugin count.
				if (tune.IsSupported)
				{
					tune.TuneUpErrors.Clear();
					ReloadData(tune);
					if (tune.TuneUpErrors.Count > 0)
					{
						errs = new Errors();
						errs.Init(tune.TuneUpErrors);
						errs.Text = "Errors - Load - " + tune.Name;
						errs.ShowDialog(this);
					}
					cat = null;
					isNew = true;
					foreach (TreeNode node in treeView1.Nodes)
					{
						if (node.Text.Equals(tune.Category))
						{
							isNew = false;
							cat = node;
							break;
						}
					}
					// New categories get image 0 and start checked; tweaks get image 1 and also
					// start checked, so a fresh load selects everything.
					if (isNew)
					{
						cat = treeView1.Nodes.Add(tune.Category);
						cat.ImageIndex = 0;
						cat.SelectedImageIndex = 0;
						cat.Checked = true;
					}
					tn = cat.Nodes.Add(tune.Name);
					tn.Tag = tune;
					tn.ImageIndex = 1;
					tn.SelectedImageIndex = 1;
					tn.Checked = true;
				}				
				i++;
			}
		}

		/// <summary>
		/// Fills the tree, then briefly shows the bar full before clearing it to zero for the next
		/// operation.
		/// </summary>
		private void ReloadAllInfo()
		{
			LoadInfo();
			progressBar1.Value = 100;
			progressBar1.Refresh();
			progressBar1.Value = 0;
			progressBar1.Refresh();
		}

		/// <summary>
		/// Reconnects to the server at address, rebuilds the tree and sets the UI state; whatever
		/// fails, the tree and task pane are re-enabled at the end.
		/// </summary>
		private void ReloadAll()
		{
			// Reading and decrypting the stored password happens outside the try block below, so a
			// failure here goes to the caller rather than to the connection error message.
			if (address == null)
			{
				System.IO.StreamReader inStream = new System.IO.StreamReader(Application.StartupPath + "\\Password.xml");
				System.Xml.Serialization.XmlSerializer xmls = new System.Xml.Serialization.XmlSerializer(typeof(string));
				string enc_pwd = (string)(xmls.Deserialize(inStream));
				inStream.Close();
				enc_pwd = new Cylerio.Encryption.BlowfishSimple("BLOWFISH_KEY_PLACEHOLDER").Decrypt(enc_pwd);
				address = System.Net.Dns.GetHostName();
				password = Cylerio.XMark.Services.Service.AlphaEncode(enc_pwd);
			}

			bool error = false;

			try
			{
				// The tree and task pane are disabled and the grid cleared while loading so no
				// handler runs against half-built nodes during the DoEvents calls.
				lastReportFile = null;
				xpTaskPane1.Enabled = false;
				treeView1.Enabled = false;
				propertyGrid1.SelectedObject = null;
				treeView1.SuspendLayout();
				treeView1.BeginUpdate();
				label5.Text = "Loading optimizations...";
				label5.Refresh();
				label1.Text = "System Tune-Up for " + address;
				label1.Refresh();
				System.Windows.Forms.Application.DoEvents();
				try
				{
					treeView1.Nodes.Clear();
				}
				catch (System.Exception)
				{
				}
				// The URI carries the host, port 7072 and the encoded password;
				// Activator.GetObject only creates a proxy, so no network traffic happens yet.
				manager = (Cylerio.XMark.Plugins.PluginManager)Activator.GetObject(typeof(Cylerio.XMark.Plugins.PluginManager), "tcp://" + address + ":7072/XMark/Plugins/Server/Tune/" + password);
				try
				{
					// ToString is the first call that reaches the server, so connection and
					// password failures surface here and are rethrown with a friendlier message.
					manager.ToString();
				}
				catch (Exception e)
				{
					throw new Exception(e.Message + " - Error connecting to system. Make sure the XMark service is started on the target system (" + address + ") and that you typed the correct XMark Services password.");
				}
				try
				{
					// If Initialize fails, the plugins are freed and Initialize is tried once
					// more; a second failure goes to the outer catch.
					manager.Initialize();
				}
				catch (Exception)
				{
					manager.FreePlugins();
					manager.Initialize();
				}
				try
				{
					// Plugin loading errors are shown but not fatal, so the tree is still filled
					// with whatever plugins did load.
					manager.LoadPlugins("Plugins\\Server\\Tune", mainForm.GetXMarkSettings().ShowServerPluginErrors);
				}
				catch (Exception e)
				{
					Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, e.Message + " - Error loading plugins. Make sure plugins are properly installed and configured on the target system (" + address + ").");
				}
				// ReloadAllInfo runs whether or not LoadPlugins failed, so a failed plugin load
				// still leaves a tree built from whatever manager.Plugins holds.
				ReloadAllInfo();
				try
				{
					foreach (TreeNode tn in treeView1.Nodes)
					{
						tn.Expand();
					}
				}
				catch (Exception)
				{
					error = true;
				}
			}
			catch (System.Exception e)
			{
				Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, "Could not connect to XMark server. Error details:" + Environment.NewLine + e.Message + Environment.NewLine + e.StackTrace.ToString());
				error = true;
			}
			treeView1.EndUpdate();
			treeView1.ResumeLayout(true);
			xpTaskPane1.Enabled = true;
			treeView1.Enabled = true;
			label5.Text = "Ready.";
			label5.Refresh();
			// On any failure the Reporting group is disabled, because reports would be built from
			// an empty or partial tree.
			if (error)
			{
				xpTaskPaneGroup3.Enabled = false;
				label5.Text = "No information available.";
				label5.Refresh();
			}
			else
			{
				xpTaskPaneGroup3.Enabled = true;
			}
			System.Windows.Forms.Application.DoEvents();
		}

		/// <summary>
		/// Loads the tree only once per session, unless Reload Tree or Connect To reset the flags;
		/// DetectLastReport runs every time so an earlier report on disk becomes viewable.
		/// </summary>
		public void Preload()
		{
			if (!loaded && !loading)
			{
				loading = true;
				ReloadAll();
				loaded = true;
				loading = false;
			}
			DetectLastReport();
		}

		/// <summary>
		/// Scales the control by the main form's DPI relative to 96; at 120 DPI both factors are
		/// 1.25.
		/// </summary>
		private void TuneUpControl_Load(object sender, System.EventArgs e)
		{
			Graphics g = Graphics.FromHwnd(mainForm.GetFormObject().Handle);
			Scale(g.DpiX / 96.0f, g.DpiY / 96.0f);
			g.Dispose();
		}

		/// <summary>
		/// Category nodes carry no Tag, so selecting one clears the grid instead of showing a
		/// configuration.
		/// </summary>
		private void treeView1_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
		{
			if (e.Node.Tag != null)
			{
				propertyGrid1.SelectedObject = (e.Node.Tag as Cylerio.XMark.Plugins.ITuneUp).Configuration;
			}
			else
			{
				propertyGrid1.SelectedObject = null;
			}
		}

		/// <summary>
		/// Reloads only the checked tweaks from the server, showing each tweak's load errors as
		/// they occur, then refreshes the grid.
		/// </summary>
		private void ReloadSelected()
		{
			Cylerio.XMark.Plugins.ITuneUp tune;
			Errors errs;
			foreach (TreeNode cat in treeView1.Nodes)
			{
				foreach (TreeNode tun in cat.Nodes)
				{
					if (tun.Checked && tun.Tag != null && tun.Tag is Cylerio.XMark.Plugins.ITuneUp)
					{
						tune = tun.Tag as Cylerio.XMark.Plugins.ITuneUp;
						tune.TuneUpErrors.Clear();
						ReloadData(tun.Tag as Cylerio.XMark.Plugins.ITuneUp);
						if (tune.TuneUpErrors.Count > 0)
						{
							errs = new Errors();
							errs.Init(tune.TuneUpErrors);
							errs.Text = "Errors - Load - " + tune.Name;
							errs.ShowDialog(this);
						}
					}
				}
			}

			// Setting SelectedObject to null first makes the grid redraw even when the same
			// Configuration object is selected again. The empty catch covers a missing selection
			// or a selected category node, which both throw on the cast result.
			try
			{
				propertyGrid1.SelectedObject = null;
				propertyGrid1.SelectedObject = (treeView1.SelectedNode.Tag as Cylerio.XMark.Plugins.ITuneUp).Configuration;
			}
			catch (System.Exception)
			{
			}
		}

		/// <summary>
		/// Same as ReloadSelected but ignores check state, so every tweak is reloaded; used after a
		/// backup restore that may have changed any of them.
		/// </summary>
		private void ReloadAllNodeData()
		{
			Cylerio.XMark.Plugins.ITuneUp tune;
			Errors errs;
			foreach (TreeNode cat in treeView1.Nodes)
			{
				foreach (TreeNode tun in cat.Nodes)
				{
					if (tun.Tag != null && tun.Tag is Cylerio.XMark.Plugins.ITuneUp)
					{
						tune = tun.Tag as Cylerio.XMark.Plugins.ITuneUp;
						tune.TuneUpErrors.Clear();
						ReloadData(tun.Tag as Cylerio.XMark.Plugins.ITuneUp);
						if (tune.TuneUpErrors.Count > 0)
						{
							errs = new Errors();
							errs.Init(tune.TuneUpErrors);
							errs.Text = "Errors - Load - " + tune.Name;
							errs.ShowDialog(this);
						}
					}
				}
			}

			try
			{
				propertyGrid1.SelectedObject = null;				
				propertyGrid1.SelectedObject = (treeView1.SelectedNode.Tag as Cylerio.XMark.Plugins.ITuneUp).Configuration;
			}
			catch (System.Exception)
			{
			}
		}

		private void xpLink1_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			ReloadSelected();
			Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, "Settings were reloaded from the registry for the selected items.");
		}

		/// <summary>
		/// Forces a full reconnect and rebuild, setting the flags the same way Preload does so a
		/// concurrent Preload is held off.
		/// </summary>
		private void xpLink13_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			loaded = false;
			loading = true;
			ReloadAll();
			loaded = true;
			loading = false;
		}

		/// <summary>
		/// Looks up a tweak by its tree path, which with the "/" separator is "Category/Name", for
		/// example "Network/Buffers"; the match ignores case and returns null when nothing matches.
		/// </summary>
		public Cylerio.XMark.Plugins.ITuneUp FindTuneUp(string path)
		{
			foreach (TreeNode cat in treeView1.Nodes)
			{
				foreach (TreeNode tun in cat.Nodes)
				{
					if (tun.FullPath.ToLower().Equals(path.ToLower()))
					{
						return tun.Tag as Cylerio.XMark.Plugins.ITuneUp;
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Writes the plugin's own serialized configuration string to the stream; the caller owns
		/// and closes the stream.
		/// </summary>
		public void SerializeConfig(Cylerio.XMark.Plugins.ITuneUp tune, System.IO.StreamWriter outStream)
		{
			string serStr;
			tune.SerializeConfig(out serStr);
			outStream.Write(serStr);
		}

		/// <summary>
		/// Resets the plugin to defaults before applying the stored text, then refreshes the grid
		/// for the selected node as ReloadSelected does.
		/// </summary>
		public void DeserializeConfig(Cylerio.XMark.Plugins.ITuneUp tune, System.IO.StreamReader inStream)
		{
			tune.SetDefaults();
			tune.DeserializeConfig(inStream.ReadToEnd());
			try
			{
				propertyGrid1.SelectedObject = null;
				propertyGrid1.SelectedObject = (treeView1.SelectedNode.Tag as Cylerio.XMark.Plugins.ITuneUp).Configuration;
			}
			catch (System.Exception)
			{
			}
		}

		/// <summary>
		/// Saves the plugin's current configuration to
		/// Tune\Backups\&lt;stamp&gt;\Category.Name.xml, where the stamp is the date as a Windows
		/// file time number; errors go into TuneUpErrors.
		/// </summary>
		private void BackupData(Cylerio.XMark.Plugins.ITuneUp tune, System.DateTime date)
		{
			try
			{
				// Apply passes one date to every tweak, so all backups from a single Apply click
				// share one folder.
				string dir = date.ToFileTime().ToString();
				System.IO.Directory.CreateDirectory(Application.StartupPath + "\\Tune\\Backups\\" + dir);
				System.IO.StreamWriter outStream =  new System.IO.StreamWriter(Application.StartupPath + "\\Tune\\Backups\\" + dir + "\\" + tune.Category + "." + tune.Name + ".xml");
				SerializeConfig(tune, outStream);
				outStream.Close();
			}
			catch (System.Exception e)
			{
				tune.TuneUpErrors.Add(new Cylerio.XMark.Plugins.TuneUpError(e.Message, tune.Category + "/" + tune.Name, e.ToString(), System.DateTime.Now, true));
			}
		}

		/// <summary>
		/// Saves the user's edited configuration to a temp file, reloads the live values from the
		/// system and backs those up, then restores the edited values and applies them; this order
		/// is what makes the backup hold the state before the change.
		/// </summary>
		private void ApplyData(Cylerio.XMark.Plugins.ITuneUp tune, System.DateTime date)
		{	
			try
			{
				System.IO.StreamWriter outStream = new System.IO.StreamWriter(Application.StartupPath + "\\Temp\\UserCfg.xml", false);
				SerializeConfig(tune, outStream);
				outStream.Close();
				// ReloadData turns Load failures into TuneUpErrors instead of throwing, so the
				// steps that follow still run.
				ReloadData(tune);
				BackupData(tune, date);
				System.IO.StreamReader inStream = new System.IO.StreamReader(Application.StartupPath + "\\Temp\\UserCfg.xml");
				DeserializeConfig(tune, inStream);
				inStream.Close();
				System.IO.File.Delete(Application.StartupPath + "\\Temp\\UserCfg.xml");
				tune.Apply();
			}
			catch (System.Exception e)
			{
				tune.TuneUpErrors.Add(new Cylerio.XMark.Plugins.TuneUpError(e.Message, tune.Category + "/" + tune.Name, e.ToString(), System.DateTime.Now, true));
			}
		}

		/// <summary>
		/// Applies every checked tweak with a shared timestamp; without a license key, a counter in
		/// Data\TuneUpApplyCount.xml limits how often this can run.
		/// </summary>
		private void xpLink2_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			int lLimit;
			string lKey;
			mainForm.GetLicenseDetails(out lLimit, out lKey);
			if (lKey == null || lKey.Length == 0)
			{
				int apply_count;
				try
				{
					// A missing or unreadable counter file counts as zero uses.
					apply_count =  (int)Cylerio.NETXP.Utility.Utility.Deserialize(Application.StartupPath + "\\Data\\TuneUpApplyCount.xml", typeof(int));
				}
				catch (System.Exception)
				{
					apply_count = 0;
				}
				if (apply_count >= 3)
				{
					const string msg = "The limit has been reached for how many times you can apply settings. You cannot apply settings more than 3 times in this trial version.";
					if (Cylerio.NETXP.Utility.Msg.AskIsYes(mainForm.GetFormObject(), Application.ProductName, msg + Environment.NewLine + Environment.NewLine + "Would you like to purchase the full version?"))
					{
						System.Diagnostics.Process.Start("http://www.vendor.example/webapp");
					}
					return;
				}
				// The counter is saved before applying, so with a stored count of 2 this click
				// saves 3 and proceeds, and the next click is refused.
				apply_count++;
				Cylerio.NETXP.Utility.Utility.Serialize(apply_count, Application.StartupPath + "\\Data\\TuneUpApplyCount.xml", false);
			}

			System.DateTime date = System.DateTime.Now;
			Cylerio.XMark.Plugins.ITuneUp tune;
			Errors errs;
			foreach (TreeNode cat in treeView1.Nodes)
			{
				foreach (TreeNode tun in cat.Nodes)
				{
					if (tun.Checked && tun.Tag != null && tun.Tag is Cylerio.XMark.Plugins.ITuneUp)
					{
						tune = tun.Tag as Cylerio.XMark.Plugins.ITuneUp;
						tune.TuneUpErrors.Clear();
						ApplyData(tun.Tag as Cylerio.XMark.Plugins.ITuneUp, date);
						if (tune.TuneUpErrors.Count > 0)
						{
							errs = new Errors();
							errs.Init(tune.TuneUpErrors);
							errs.Text = "Errors - Apply - " + tune.Name;
							errs.ShowDialog(this);
						}
					}
				}
			}
			// The confirmation is shown even when some tweaks reported errors in their dialogs.
			Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, "Settings were applied to the registry and a backup was made for the selected items.");
		}

		/// <summary>
		/// The Backups dialog gets this control through TuneCtl; afterwards all tweaks are
		/// reloaded, checked or not, since a restore may touch any of them.
		/// </summary>
		private void xpLink8_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			Backups f = new Backups();
			f.TuneCtl = this;
			f.ShowDialog(this);
			ReloadAllNodeData();
		}

		private void treeView1_DoubleClick(object sender, System.EventArgs e)
		{
		}

		/// <summary>
		/// Resets the checked tweaks to their defaults in memory only; nothing is written to the
		/// system until Apply Settings.
		/// </summary>
		private void xpLink9_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			Cylerio.XMark.Plugins.ITuneUp tune;
			Errors errs;
			foreach (TreeNode cat in treeView1.Nodes)
			{
				foreach (TreeNode tun in cat.Nodes)
				{
					if (tun.Checked && tun.Tag != null && tun.Tag is Cylerio.XMark.Plugins.ITuneUp)
					{
						tune = tun.Tag as Cylerio.XMark.Plugins.ITuneUp;
						tune.TuneUpErrors.Clear();
						tune.SetDefaults();
						if (tune.TuneUpErrors.Count > 0)
						{
							errs = new Errors();
							errs.Init(tune.TuneUpErrors);
							errs.Text = "Errors - Set Defaults - " + tune.Name;
							errs.ShowDialog(this);
						}
					}
				}
			}
			try
			{
				propertyGrid1.SelectedObject = null;
				propertyGrid1.SelectedObject = (treeView1.SelectedNode.Tag as Cylerio.XMark.Plugins.ITuneUp).Configuration;
			}
			catch (System.Exception)
			{
			}
			Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, "Default settings were restored for the selected items.");
		}

		/// <summary>
		/// Lets each checked tweak pick its best values for the given bias, in memory only, and
		/// refreshes the grid; Apply Settings is still needed to write them.
		/// </summary>
		private void ApplyBest(Cylerio.XMark.Plugins.TuneUpBias bias)
		{
			Cylerio.XMark.Plugins.ITuneUp tune;
			Errors errs;
			foreach (TreeNode cat in treeView1.Nodes)
			{
				foreach (TreeNode tun in cat.Nodes)
				{
					if (tun.Checked && tun.Tag != null && tun.Tag is Cylerio.XMark.Plugins.ITuneUp)
					{
						tune = tun.Tag as Cylerio.XMark.Plugins.ITuneUp;
						tune.TuneUpErrors.Clear();
						tune.SetBest(bias);
						if (tune.TuneUpErrors.Count > 0)
						{
							errs = new Errors();
							errs.Init(tune.TuneUpErrors);
							errs.Text = "Errors - Set Best - " + tune.Name;
							errs.ShowDialog(this);
						}
					}
				}
			}
			try
			{
				propertyGrid1.SelectedObject = null;
				propertyGrid1.SelectedObject = (treeView1.SelectedNode.Tag as Cylerio.XMark.Plugins.ITuneUp).Configuration;
			}
			catch (System.Exception)
			{
			}
			Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, "Best settings were applied to the selected items. Click Apply Settings to save these to the registry.");
		}

		private void xpLink10_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			// Opens the bias menu just below the link, 16 pixels in from its left edge.
			contextMenu1.Show(xpLink10, new Point(16, xpLink10.Height));
		}

		private void menuItem1_Click(object sender, System.EventArgs e)
		{
			ApplyBest(Cylerio.XMark.Plugins.TuneUpBias.Quality);
		}

		private void menuItem2_Click(object sender, System.EventArgs e)
		{
			ApplyBest(Cylerio.XMark.Plugins.TuneUpBias.Speed);
		}

		private void menuItem3_Click(object sender, System.EventArgs e)
		{
			ApplyBest(Cylerio.XMark.Plugins.TuneUpBias.Both);
		}

		#region Connect To..., Save As Preset..., Manage Presets...

		/// <summary>
		/// Switches to another host: a licensed edition with a system limit of 1 or less is
		/// refused, while an empty key (trial) is allowed through.
		/// </summary>
		private void xpLink3_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			int lLimit;
			string lKey;
			mainForm.GetLicenseDetails(out lLimit, out lKey);
			if (lKey != null && lKey.Length > 0 && lLimit <= 1)
			{
				Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, "You cannot access remote systems using Standard Edition, because its license is only valid for one system.");
				return;
			}
			Login f = new Login();
			if (f.ShowDialog(this) == DialogResult.OK)
			{
				address = f.autoTextBox1.Text;
				password = Cylerio.XMark.Services.Service.AlphaEncode(f.textBox2.Text);
				// Releases the old server's plugins first; the catch also covers a null manager
				// left by an earlier failed load.
				try
				{
					manager.FreePlugins();
					manager = null;
				}
				catch (Exception)
				{
					manager = null;
				}
				loaded = false;
				loading = true;
				ReloadAll();
				loaded = true;
				loading = false;
			}
		}

		/// <summary>
		/// Saves the checked tweaks' configurations as a named preset folder under Tune\Presets,
		/// with a Preset.xml holding the name, description and date.
		/// </summary>
		private void xpLink11_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			try
			{
				Cylerio.XMark.Plugins.ITuneUp tune;
				PresetDesc pd = new PresetDesc();
				Preset f = new Preset();
				if (f.ShowDialog(this) == DialogResult.Cancel)
				{
					return;
				}
				pd.Name = f.textBox1.Text;
				pd.Description = f.textBox2.Text;
				pd.Date = System.DateTime.Now;
			
				string pre_name = pd.Name;
				if (pre_name.Length == 0)
				{
					Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, "An invalid name was entered for the preset name. The name should not be empty.");
					return;
				}
				// Names made only of dots and spaces are rejected; for example ". ." trims to
				// empty, while "a." is kept.
				if (pre_name.Trim('.', ' ').Length == 0)
				{
					Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, "An invalid name was entered for the preset name. The name should not be made of dots and spaces only.");
					return;
				}
				// The preset name becomes a folder name, so path-invalid characters and every
				// separator character are rejected with a message naming them.
				foreach (System.Char c in System.IO.Path.InvalidPathChars)
				{
					if (pre_name.IndexOf(c.ToString()) > -1)
					{
						string msg = "An invalid name was entered for the preset name. The name should not contain any of the following characters: ";
						foreach (System.Char c1 in System.IO.Path.InvalidPathChars)
						{
							msg += c1.ToString()  + ' ';
						}
						Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, msg);
						return;
					}
					if (pre_name.IndexOf(System.IO.Path.AltDirectorySeparatorChar.ToString()) > -1)
					{
						string msg = "An invalid name was entered for the preset name. The name contains the invalid character: ";
						msg += System.IO.Path.AltDirectorySeparatorChar.ToString();
						Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, msg);
						return;
					}
					if (pre_name.IndexOf(System.IO.Path.DirectorySeparatorChar.ToString()) > -1)
					{
						string msg = "An invalid name was entered for the preset name. The name contains the invalid character: ";
						msg += System.IO.Path.DirectorySeparatorChar.ToString();
						Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, msg);
						return;
					}
					if (pre_name.IndexOf(System.IO.Path.PathSeparator.ToString()) > -1)
					{
						string msg = "An invalid name was entered for the preset name. The name contains the invalid character: ";
						msg += System.IO.Path.PathSeparator.ToString();
						Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, msg);
						return;
					}
					if (pre_name.IndexOf(System.IO.Path.VolumeSeparatorChar.ToString()) > -1)
					{
						string msg = "An invalid name was entered for the preset name. The name contains the invalid character: ";
						msg += System.IO.Path.VolumeSeparatorChar.ToString();
						Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, msg);
						return;
					}
				}

				// Overwriting deletes the whole existing preset folder first, so tweaks that are
				// not checked now do not remain from the old preset.
				if (System.IO.Directory.Exists(Application.StartupPath + "\\Tune\\Presets\\" + pre_name))
				{
					if (!Cylerio.NETXP.Utility.Msg.AskIsYes(this, Application.ProductName, "A preset with that name already exists. Overwrite it?"))
					{
						return;
					}
					System.IO.Directory.Delete(Application.StartupPath + "\\Tune\\Presets\\" + pre_name, true);
				}

				try
				{
					System.IO.Directory.CreateDirectory(Application.StartupPath + "\\Tune\\Presets\\" + pre_name);
					foreach (TreeNode cat in treeView1.Nodes)
					{
						foreach (TreeNode tun in cat.Nodes)
						{
							if (tun.Checked && tun.Tag != null && tun.Tag is Cylerio.XMark.Plugins.ITuneUp)
							{
								// A tweak that fails to serialize is reported as a warning and
								// skipped, so the rest of the preset is still written.
								try
								{
									tune = tun.Tag as Cylerio.XMark.Plugins.ITuneUp;
									System.IO.StreamWriter outStream =  new System.IO.StreamWriter(Application.StartupPath + "\\Tune\\Presets\\" + pre_name + "\\" + tune.Category + "." + tune.Name + ".xml");
									SerializeConfig(tune, outStream);
									outStream.Close();
								}
								catch (System.Exception ex)
								{
									mainForm.HandleException(ex, Cylerio.XMark.Plugins.ErrorLevel.Warning);
								}
							}
						}
					}
					Cylerio.NETXP.Utility.Utility.Serialize(pd, Application.StartupPath + "\\Tune\\Presets\\" + pre_name + "\\Preset.xml", false);
				}
				catch (System.Exception ex)
				{
					mainForm.HandleException(ex, Cylerio.XMark.Plugins.ErrorLevel.Warning);
				}
			}
			catch (System.Exception ex)
			{
				mainForm.HandleException(ex, Cylerio.XMark.Plugins.ErrorLevel.Fatal);
			}
		}

		private void xpLink12_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			Cylerio.XMark.TuneUp.Presets f = new Cylerio.XMark.TuneUp.Presets();
			f.TuneCtl = this;
			f.ShowDialog(this);
		}

		#endregion

		#region Tune-Up Report Functions

		/// <summary>
		/// Counts categories with at least one checked tweak and sets each category's check to
		/// match; GenerateReport relies on those category checks, so this must run before its loop.
		/// </summary>
		private void ComputeCounts(out int catCount, out int twkCount)
		{
			catCount = 0;
			twkCount = 0;
			foreach (TreeNode cat in treeView1.Nodes)
			{
				twkCount = 0;
				foreach (TreeNode tun in cat.Nodes)
				{
					if (tun.Checked)
					{
						twkCount++;
					}
				}
				if (twkCount != 0)
				{
					catCount++;
					cat.Checked = true;
				}
				else
				{
					cat.Checked = false;
				}
			}
		}

		/// <summary>
		/// Counts the checked children of one node, giving the exact size for a category's Tweaks
		/// array.
		/// </summary>
		private void ComputeCount(TreeNode tn, out int count)
		{
			count = 0;
			foreach (TreeNode tun in tn.Nodes)
			{
				if (tun.Checked)
				{
					count++;
				}
			}
		}

		/// <summary>
		/// Writes the report. The exact FormatXML flag produces Report.xml plus Normal.xml and
		/// Printable.xml, which differ only in the stylesheet they reference; any other flag value
		/// produces Report.txt. Either way lastReportFile is set to the file to display.
		/// </summary>
		private void SaveReport(ReportFlags flags, Cylerio.XMark.TuneUp.XML.System sys)
		{
			if (flags == ReportFlags.FormatXML)
			{
				Cylerio.NETXP.Utility.Utility.Serialize(sys, Application.StartupPath + "\\Reports\\Tune\\Report.xml", false);
				System.IO.File.Copy(Application.StartupPath + "\\Reports\\Tune\\Report.xml", Application.StartupPath + "\\Reports\\Tune\\Normal.xml", true);
				System.IO.File.Copy(Application.StartupPath + "\\Reports\\Tune\\Report.xml", Application.StartupPath + "\\Reports\\Tune\\Printable.xml", true);
				System.IO.StreamReader r = new System.IO.StreamReader(Application.StartupPath + "\\Reports\\Tune\\Normal.xml");
				string xml = r.ReadToEnd();
				r.Close();
				// IndexOf("?>") + 2 is the position just after the XML declaration, which is where
				// a stylesheet processing instruction has to go.
				xml = xml.Insert(xml.IndexOf("?>") + 2, Environment.NewLine + "<?xml-stylesheet type=\"text/xsl\" href=\"Normal.xsl\"?>");
				System.IO.StreamWriter w = new System.IO.StreamWriter(Application.StartupPath + "\\Reports\\Tune\\Normal.xml");
				w.Write(xml);
				w.Close();
				r = new System.IO.StreamReader(Application.StartupPath + "\\Reports\\Tune\\Printable.xml");
				xml = r.ReadToEnd();
				r.Close();
				xml = xml.Insert(xml.IndexOf("?>") + 2, Environment.NewLine + "<?xml-stylesheet type=\"text/xsl\" href=\"Printable.xsl\"?>");
				w = new System.IO.StreamWriter(Application.StartupPath + "\\Reports\\Tune\\Printable.xml");
				w.Write(xml);
				w.Close();
				lastReportFile = Application.StartupPath + "\\Reports\\Tune\\Normal.xml";
				return;
			}
			System.IO.StreamWriter outStream =  new System.IO.StreamWriter(Application.StartupPath + "\\Reports\\Tune\\Report.txt", false);
			// Each heading is underlined with a run of characters matching its length.
			string title = "SYSTEM TUNE-UP FOR " + sys.Name.ToUpper();
			outStream.WriteLine(title);
			outStream.WriteLine(new string('*', title.Length));
			foreach (Cylerio.XMark.TuneUp.XML.Category cat in sys.Categories)
			{
				outStream.WriteLine(cat.Name.ToUpper());
				outStream.WriteLine(new string('^', cat.Name.Length));
				foreach (Cylerio.XMark.TuneUp.XML.Tweak tun in cat.Tweaks)
				{
					outStream.WriteLine(" " + tun.Name);
					outStream.WriteLine(" " + new string('-', tun.Name.Length));
					outStream.WriteLine(" PROPERTY" + new string(' ', 20)  + "  VALUE"); 
					foreach (Cylerio.XMark.TuneUp.XML.Property pro in tun.Properties)
					{
						if (pro.Value == null)
						{
							continue;
						}
						// Names are left-aligned in 28 columns after one space, and values come
						// after two more spaces, so a value starts at column 1 + 28 + 2 = 31; each
						// "·" in a value becomes a line break plus 31 spaces, which lines the next
						// part up under it.
						outStream.WriteLine(" {0,-28}  {1,-28}", pro.Name, pro.Value.Replace("·", Environment.NewLine + new string(' ', 31)));
					}
					outStream.WriteLine("");
				}
				outStream.WriteLine("");
			}
			string copy = "Copyright © 2003 Cylerio Software. All Rights Reserved.";
			outStream.WriteLine(new string('_', copy.Length));
			outStream.WriteLine(copy);
			outStream.Close();
			lastReportFile = Application.StartupPath + "\\Reports\\Tune\\Report.txt";
		}

	

		/// <summary>
		/// Builds an object tree of the checked categories, tweaks and configuration property
		/// values, saves it through SaveReport and shows it in the main form's browser tab. Without
		/// a license key, Data\TuneUpCount.xml limits it to three runs.
		/// </summary>
		private void GenerateReport(ReportFlags flags)
		{
			int lLimit;
			string lKey;
			mainForm.GetLicenseDetails(out lLimit, out lKey);
			if (lKey == null || lKey.Length == 0)
			{
				int count;
				try
				{
					count =  (int)Cylerio.NETXP.Utility.Utility.Deserialize(Application.StartupPath + "\\Data\\TuneUpCount.xml", typeof(int));
				}
				catch (System.Exception)
				{
					count = 0;
				}
				if (count >= 3)
				{
					const string msg = "The 3-report limit has been reached. You cannot generate a report more than 3 times in this trial version.";
					if (Cylerio.NETXP.Utility.Msg.AskIsYes(mainForm.GetFormObject(), Application.ProductName, msg + Environment.NewLine + Environment.NewLine + "Would you like to purchase the full version?"))
					{
						System.Diagnostics.Process.Start("http://www.vendor.example/webapp");
					}
					return;
				}
				count++;
				Cylerio.NETXP.Utility.Utility.Serialize(count, Application.StartupPath + "\\Data\\TuneUpCount.xml", false);
			}

			int catCount = 0;
			int twkCount = 0;
			int i, j, l;
			l = j = i = 0;

			label5.Text = "Creating report...";
			label5.Refresh();
			progressBar1.Value = 0;
			progressBar1.Refresh();
			System.Windows.Forms.Application.DoEvents();
			Cylerio.XMark.TuneUp.XML.System sys = new Cylerio.XMark.TuneUp.XML.System();
			sys.Name = address;
			sys.Date = System.DateTime.Now.ToShortDateString() + " " + System.DateTime.Now.ToShortTimeString();
			// After this call only categories with a checked tweak stay checked, and catCount
			// sizes the Categories array exactly.
			this.ComputeCounts(out catCount, out twkCount);
			sys.Categories = new Cylerio.XMark.TuneUp.XML.Category[catCount];
			progressBar1.Value = 10;
			progressBar1.Refresh();
			foreach (TreeNode cat in treeView1.Nodes)
			{
				if (cat.Checked)
				{
					sys.Categories[l] = new Cylerio.XMark.TuneUp.XML.Category();
					sys.Categories[l].Name = cat.Text;
					ComputeCount(cat, out twkCount);
					sys.Categories[l].Tweaks = new Cylerio.XMark.TuneUp.XML.Tweak[twkCount];
					j = 0;

					foreach (TreeNode tun in cat.Nodes)
					{
						if (tun.Checked)
						{
							sys.Categories[l].Tweaks[j] = new Cylerio.XMark.TuneUp.XML.Tweak();
							sys.Categories[l].Tweaks[j].Name = tun.Text;
							// The ID joins the category text and the tweak's index, so the third
							// tweak under "Network" gets "Network2".
							sys.Categories[l].Tweaks[j].ID = cat.Text + tun.Index;
							// Properties are read by reflection from the configuration's runtime
							// type, and one slot is reserved for each public property.
							int propCount = (tun.Tag as Cylerio.XMark.Plugins.ITuneUp).Configuration.GetType().GetProperties().Length;
							sys.Categories[l].Tweaks[j].Properties = new Cylerio.XMark.TuneUp.XML.Property[propCount];
							i = 0;
							foreach (System.Reflection.PropertyInfo pro in (tun.Tag as Cylerio.XMark.Plugins.ITuneUp).Configuration.GetType().GetProperties())
							{
								try
								{
									sys.Categories[l].Tweaks[j].Properties[i] = new Cylerio.XMark.TuneUp.XML.Property();
									sys.Categories[l].Tweaks[j].Properties[i].Name = pro.Name;
									// Through the getter: Mono's PropertyInfo.GetValue does not reach through a remoting proxy.
									sys.Categories[l].Tweaks[j].Properties[i].Value = System.Convert.ToString(pro.GetGetMethod().Invoke((tun.Tag as Cylerio.XMark.Plugins.ITuneUp).Configuration, null));
									i++;
								}
								catch (System.Exception)
								{
								}
							}
							j++;
						}
					}
					l++;
				}
				if (catCount != 0)
				{
					// Progress is tied to finished categories; with two checked categories it
					// reaches 52 after the first and 95 after the second. Unchecked categories
					// repeat the last value.
					progressBar1.Value = 10 + l * 85 / catCount;
					progressBar1.Refresh();
					System.Windows.Forms.Application.DoEvents();
				}
			}
			progressBar1.Value = 95;
			progressBar1.Refresh();
			System.Windows.Forms.Application.DoEvents();
			SaveReport(flags, sys);
			progressBar1.Value = 100;
			progressBar1.Refresh();
			label5.Text = "Ready.";
			label5.Refresh();
			System.Windows.Forms.Application.DoEvents();			
			// Tab index 1 of the main form holds the web browser, which then opens the file
			// SaveReport just recorded.
			mainForm.GetTabControl().SelectedIndex = 1;
			AxSHDocVw.AxWebBrowser wb = (AxSHDocVw.AxWebBrowser)mainForm.GetWebBrowserControl();
			object oNull = null;
			wb.Navigate(lastReportFile, ref oNull, ref oNull, ref oNull, ref oNull);
			System.Windows.Forms.Application.DoEvents();
		}

		/// <summary>
		/// Asks for the report format: the first radio button keeps exactly FormatXML, and any
		/// other choice adds FormatTXT, which SaveReport treats as a text report.
		/// </summary>
		private void xpLink4_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			ReportOptions f = new ReportOptions();
			if (f.ShowDialog(this) == DialogResult.OK)
			{
				ReportFlags flag = ReportFlags.FormatXML;
				if (!f.radioButton1.Checked)
				{
					flag |= ReportFlags.FormatTXT;
				}
				GenerateReport(flag);
			}
		}

		/// <summary>
		/// Only fills lastReportFile when it is empty, preferring the XML report over the text one
		/// when both exist on disk.
		/// </summary>
		private void DetectLastReport()
		{
			if (System.IO.File.Exists(Application.StartupPath + "\\Reports\\Tune\\Normal.xml") && Cylerio.NETXP.Utility.Utility.IsNull(lastReportFile))
			{
				lastReportFile = Application.StartupPath + "\\Reports\\Tune\\Normal.xml";
			}
			else if (System.IO.File.Exists(Application.StartupPath + "\\Reports\\Tune\\Report.txt") && Cylerio.NETXP.Utility.Utility.IsNull(lastReportFile))
			{
				lastReportFile = Application.StartupPath + "\\Reports\\Tune\\Report.txt";
			}
		}

		/// <summary>
		/// Opens the last report in the browser tab, or asks for a report first when none is known.
		/// </summary>
		private void xpLink5_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			if (lastReportFile == null)
			{
				Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, "Please generate a report first.");
				return;
			}
			System.Windows.Forms.Application.DoEvents();			
			mainForm.GetTabControl().SelectedIndex = 1;
			AxSHDocVw.AxWebBrowser wb = (AxSHDocVw.AxWebBrowser)mainForm.GetWebBrowserControl();
			object oNull = null;
			wb.Navigate(lastReportFile, ref oNull, ref oNull, ref oNull, ref oNull);
			System.Windows.Forms.Application.DoEvents();
		}

		/// <summary>
		/// Copies every file in Reports\Tune into a folder the user picks, overwriting same-named
		/// files, then shows that folder in the browser tab; without a license key it only offers
		/// the purchase prompt.
		/// </summary>
		private void xpLink6_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			int lLimit;
			string lKey;
			mainForm.GetLicenseDetails(out lLimit, out lKey);
			if (lKey == null || lKey.Length == 0)
			{
				string msg = "You cannot copy reports in this trial version.";
				if (Cylerio.NETXP.Utility.Msg.AskIsYes(this, Application.ProductName, msg + Environment.NewLine + Environment.NewLine + "Would you like to purchase the full version?"))
				{
					System.Diagnostics.Process.Start("http://www.vendor.example/webapp");
				}
				return;
			}
			if (lastReportFile == null)
			{
				Cylerio.NETXP.Utility.Msg.Notify(this, Application.ProductName, "Please generate a report first.");
				return;
			}
			string destination;
			Cylerio.NETXP.Utility.BrowseFlags bf = Cylerio.NETXP.Utility.BrowseFlags.BIF_RETURNONLYFSDIRS | Cylerio.NETXP.Utility.BrowseFlags.BIF_EDITBOX | Cylerio.NETXP.Utility.BrowseFlags.BIF_VALIDATE | Cylerio.NETXP.Utility.BrowseFlags.BIF_NEWDIALOGSTYLE;
			string prompt = "Please choose a folder where you wish to copy the report files.";
			if (Cylerio.NETXP.Utility.Utility.BrowseForFolder(this, out destination, prompt, bf))
			{
				// The process current directory is set to the startup folder before copying and
				// again at the end, whether or not a folder was chosen.
				System.IO.Directory.SetCurrentDirectory(Application.StartupPath);
				string[] files = System.IO.Directory.GetFiles(Application.StartupPath + "\\Reports\\Tune");
				foreach (string src in files)
				{
					System.IO.File.Copy(src, destination + "\\" + System.IO.Path.GetFileName(src), true);					
				}
				System.Windows.Forms.Application.DoEvents();			
				mainForm.GetTabControl().SelectedIndex = 1;
				AxSHDocVw.AxWebBrowser wb = (AxSHDocVw.AxWebBrowser)mainForm.GetWebBrowserControl();
				object oNull = null;
				wb.Navigate(destination, ref oNull, ref oNull, ref oNull, ref oNull);
				System.Windows.Forms.Application.DoEvents();
			}
			System.IO.Directory.SetCurrentDirectory(Application.StartupPath);
		}

		#endregion
	}
}
