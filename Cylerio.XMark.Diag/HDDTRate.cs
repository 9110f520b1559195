/*
 * Provides the Hard Drive / Transfer Rate diagnostic: HDDTRate is the IDiagTest plug-in, and its
 * Run shows HDDTRateFrm as a modal dialog. On load the form lists the drives that WMI's
 * Win32_DiskDrive reports, keeping each one's device name and size in drv beside its caption in
 * comboBox1. Run Test starts ThreadProc on a separate thread. That thread opens the drive with
 * Win32.CreateFile, times sequential reads and hands peak and average back to the UI thread
 * through Invoke. Stop and closing the form abort that thread.
 */
using System;
using System.Collections;
using System.Management;
using System.Threading;
using System.Windows.Forms;
using Cylerio.XMark.Plugins;
using Cylerio.NETXP.Wrappers;


namespace Cylerio.XMark.Diag
{
	public class HDDTRate:IDiagTest
	{
		PluginInfo plgInfo;
		DiagTestInfo testInfo;

		public HDDTRate()
		{
			// testInfo is a field, not a property, so its members can be assigned here directly
			// even if DiagTestInfo is a struct; the values are fixed for every instance.
			this.testInfo.Category = "Hard Drive";
			this.testInfo.Name = "Transfer Rate";
			this.testInfo.Description = "This test allows you to optimize your hard drive for peak transfer rate.";

		}

		#region IDiagTest Members

		public void Run()
		{
			// Blocks until the user closes the dialog.
			using (HDDTRateFrm frm = new HDDTRateFrm())
				frm.ShowDialog();

		}

		/// <summary>
		/// DiagTestInfo is a struct, so each caller gets a copy and cannot change this test's
		/// values.
		/// </summary>
		public DiagTestInfo TestInfo
		{
			get
			{
				return this.testInfo;
			}
		
		}

		/// <summary>
		/// This test has no settings; assigned values are discarded.
		/// </summary>
		public object Settings
		{
			get
			{
				return null;
			}
			set
			{
			}
		}

		public void LoadSettings()
		{
		}

		#endregion
		#region IPlugin Members

		public void SetPluginInfo(PluginInfo info)
		{
			// Stored only so GetPluginInfo can hand the same object back.
			this.plgInfo = info;
		}

		public void GetPluginInfo(out PluginInfo info)
		{
			info = this.plgInfo;
		}

		public void SaveSettings()
		{
		}

		#endregion
	}

	/// <summary>
	/// The Transfer Rate test: reads the chosen drive from its start in 1 MB blocks and shows the
	/// peak and the average rate of its 16 MB passes.
	/// </summary>
	internal class HDDTRateFrm : Form
	{
		/// <summary>
		/// Drives enter drv and comboBox1 together and in the same order.
		/// </summary>
		struct Drive
		{
			public string id;
			public ulong capacity;
		}

		/// <summary>
		/// Win32 CreateFile flags: no buffering makes reads go to the drive instead of the system
		/// cache and needs read sizes in whole sectors, as a 1 MB block is for 512- and 4096-byte
		/// sectors.
		/// </summary>
		const int FILE_FLAG_NO_BUFFERING = 0x20000000;
		const int FILE_FLAG_SEQUENTIAL_SCAN = 0x08000000;
		/// <summary>
		/// One read is 1 MB and a pass is 16 reads, so a pass moves 16 MB and 16000 divided by its
		/// milliseconds gives MB/s.
		/// </summary>
		const int BLOCK = 1048576;

		/// <summary>
		/// Raw drive handle from CreateFile, held as an int; 0 until a test opens the drive.
		/// </summary>
		int handle;
		/// <summary>
		/// Written by the worker thread and read by ShowRates, which runs only after the worker's
		/// last write.
		/// </summary>
		double peak, average;

		ArrayList drv;
		private Cylerio.NETXP.Controls.XPButton button1;
		private Cylerio.NETXP.Controls.XPButton button2;
		private System.Threading.Thread thr;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.ComboBox comboBox1;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Label label6;
		private System.Windows.Forms.Label txtPeak;
		private System.Windows.Forms.Label txtAvg;
		private System.Windows.Forms.Label lblPeak;
		private System.Windows.Forms.Label lblAverage;

		public HDDTRateFrm()
		{
			InitializeComponent();

			handle = 0;
			drv = new ArrayList();
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			this.button1 = new Cylerio.NETXP.Controls.XPButton();
			this.button2 = new Cylerio.NETXP.Controls.XPButton();
			this.label2 = new System.Windows.Forms.Label();
			this.comboBox1 = new System.Windows.Forms.ComboBox();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.txtPeak = new System.Windows.Forms.Label();
			this.txtAvg = new System.Windows.Forms.Label();
			this.lblPeak = new System.Windows.Forms.Label();
			this.lblAverage = new System.Windows.Forms.Label();
			this.label6 = new System.Windows.Forms.Label();
			this.groupBox1.SuspendLayout();
			this.SuspendLayout();
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(8, 184);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(96, 23);
			this.button1.TabIndex = 1;
			this.button1.Text = "Run &Test";
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// button2
			// 
			this.button2.Enabled = false;
			this.button2.Location = new System.Drawing.Point(128, 184);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size(96, 23);
			this.button2.TabIndex = 2;
			this.button2.Text = "&Stop";
			this.button2.Click += new System.EventHandler(this.button2_Click);
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(8, 8);
			this.label2.Size = new System.Drawing.Size(216, 16);
			this.label2.Text = "Choose a drive:";
			// 
			// comboBox1
			// 
			this.comboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBox1.Location = new System.Drawing.Point(8, 24);
			this.comboBox1.Name = "comboBox1";
			this.comboBox1.Size = new System.Drawing.Size(216, 21);
			this.comboBox1.TabIndex = 0;
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.txtPeak);
			this.groupBox1.Controls.Add(this.txtAvg);
			this.groupBox1.Controls.Add(this.lblPeak);
			this.groupBox1.Controls.Add(this.lblAverage);
			this.groupBox1.Location = new System.Drawing.Point(8, 56);
			this.groupBox1.Size = new System.Drawing.Size(216, 80);
			this.groupBox1.Text = "Statistics";
			// 
			// txtPeak
			// 
			this.txtPeak.Location = new System.Drawing.Point(128, 24);
			this.txtPeak.Size = new System.Drawing.Size(80, 23);
			this.txtPeak.Text = "0 MB/s";
			this.txtPeak.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// txtAvg
			// 
			this.txtAvg.Location = new System.Drawing.Point(128, 48);
			this.txtAvg.Size = new System.Drawing.Size(80, 23);
			this.txtAvg.Text = "0 MB/s";
			this.txtAvg.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// lblPeak
			// 
			this.lblPeak.Location = new System.Drawing.Point(8, 24);
			this.lblPeak.Size = new System.Drawing.Size(112, 23);
			this.lblPeak.Text = "Peak Transfer Rate:";
			// 
			// lblAverage
			// 
			this.lblAverage.Location = new System.Drawing.Point(8, 48);
			this.lblAverage.Size = new System.Drawing.Size(112, 23);
			this.lblAverage.Text = "Average Transfer Rate:";
			// 
			// label6
			// 
			this.label6.Location = new System.Drawing.Point(8, 144);
			this.label6.Size = new System.Drawing.Size(216, 32);
			this.label6.Text = "Please close all running programs, especially system tray programs.";
			// 
			// HDDTRateFrm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(234, 216);
			this.Controls.Add(this.label6);
			this.Controls.Add(this.groupBox1);
			this.Controls.Add(this.comboBox1);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.button2);
			this.Controls.Add(this.button1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "HDDTRateFrm";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Hard Disk Transfer Rate Test";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.HDDTRateFrm_Closing);
			this.Load += new System.EventHandler(this.HDDTRateFrm_Load);
			this.groupBox1.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion

		private void HDDTRateFrm_Load(object sender, System.EventArgs e)
		{
			// Only NT-family Windows gets the drive list; on other systems the user is told why
			// and the form closes.
			if( Environment.OSVersion.Platform == PlatformID.Win32NT )
			{
				ManagementClass cl = new ManagementClass("Win32_DiskDrive");
				foreach (ManagementObject drive in cl.GetInstances())
				{
					try
					{
						Drive d = new Drive();
						d.capacity = UInt64.Parse(drive["Size"].ToString());
						d.id = drive["Name"].ToString();
						drv.Add(d);
						comboBox1.Items.Add(drive["Caption"].ToString());
					}
					catch (Exception ex)
					{
						// An exception for one drive is shown, and the loop goes on to the next
						// drive.
						MessageBox.Show(this, ex.Message, ex.Source);
					}
				}
				if (comboBox1.Items.Count > 0)
				{
					// Preselects the first drive so Run Test can start at once.
					comboBox1.SelectedIndex = 0;
				}
			}
			else 
			{
				MessageBox.Show(this, "This test cannot run on Windows 98/Me. To run this test, upgrade to Windows 2000 or XP.", "Windows 98/Me", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				Close();
			}
		}

		/// <summary>
		/// Reads up to 16 passes of 16 blocks from the start of the drive; the rates are in MB per
		/// second of each pass's time (one millisecond added so that none is zero).
		/// </summary>
		private void ThreadProc()
		{
			// SelectedIndex is read through Invoke because the combo box belongs to the UI thread;
			// that index finds the same drive in drv.
			Drive d = (Drive)drv[(int)Invoke(new Func<int>(() => comboBox1.SelectedIndex))];
			byte[] b = new byte[BLOCK];
			int cnt = 0;
			double start, time, total = 0.0;
			// Whole 16 MB passes that fit on the drive, at most 16: a 104857600-byte drive gives
			// 104857600 / 1048576 / 16 = 6.
			ulong passes = Math.Min(d.capacity / BLOCK / 16, 16);
			peak = 0.0;

			// int.MinValue is GENERIC_READ, share mode 3 reading and writing, creation mode 3 OPEN_EXISTING.
			handle = (int)Win32.CreateFile(d.id, int.MinValue, 3, IntPtr.Zero, 3, FILE_FLAG_NO_BUFFERING | FILE_FLAG_SEQUENTIAL_SCAN, IntPtr.Zero);
			// INVALID_HANDLE_VALUE: every read would fail at once, so no rates are shown.
			if (handle == -1)
			{
				// Invoke is needed to show the message and reset the buttons from the worker
				// thread.
				Invoke(new MethodInvoker(delegate { MessageBox.Show(this, "The drive could not be opened. Run this test as an administrator.", "Error"); button2.Enabled = false; button1.Enabled = true; }));
				return;
			}
			for (ulong j=0; j<passes; j++)
			{
				start = Environment.TickCount;
				for (int k=0; k<16; k++)
				{
					Win32.ReadFile(handle, b, BLOCK, ref cnt, 0);
				}
				time = Environment.TickCount - start + 1;
				total += time;
				// A pass of 199 ms counts as 200 and rates 16000 / 200 = 80 MB/s; peak keeps the
				// fastest pass.
				peak = Math.Max(peak, 16000.0 / time);
			}
			Win32.CloseHandle((IntPtr)handle);
			// Total data over total time, not the mean of the pass rates: passes of 200 and 600 ms
			// give 32000 / 800 = 40 MB/s, where averaging their rates of 80 and about 26.7 would
			// give 53.3.
			average = passes * 16000.0 / total;
			// Invoke waits until ShowRates has run on the UI thread.
			Invoke(new MethodInvoker(ShowRates));
		}

		private void ShowRates()
		{
			txtPeak.Text = Math.Round(peak, 1) + " MB/s";
			txtAvg.Text = Math.Round(average, 1) + " MB/s";
			button2.Enabled = false;
			button1.Enabled = true;
		}

		private void button1_Click(object sender, System.EventArgs e)
		{
			if (comboBox1.SelectedIndex<0)
			{
				MessageBox.Show(this, "Please select a drive from the list.", "Error");
				return;
			}
			// The buttons change before the thread starts, so Run Test cannot start a second
			// worker.
			button2.Enabled = true;
			button1.Enabled = false;

			thr = new Thread(new ThreadStart(ThreadProc));
			// Highest priority, so other threads of this process disturb the timing less.
			thr.Priority = ThreadPriority.Highest;
			thr.Start();
		}

		private void HDDTRateFrm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// A test still running is stopped as Stop stops it, so it does not outlive the form.
			if (thr != null)
				button2_Click(sender, e);
		}

		private void button2_Click(object sender, System.EventArgs e)
		{
			button2.Enabled = false;
			button1.Enabled = true;
			// Abort stops the worker wherever it is, even mid-pass; thr is cleared so that closing
			// the form afterwards does not abort again.
			thr.Abort();
			thr = null;
		}
	}
}
