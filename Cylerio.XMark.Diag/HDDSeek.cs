/*
 * Measures hard-disk seek times as a diagnostic test plugin. HDDSeek gives the host a category,
 * name and description, and when run it shows HDDSeekFrm modally. The form lists physical drives
 * from WMI when it loads. Run Test starts two threads: a highest-priority worker that times random
 * 64 KiB unbuffered reads over four offset ranges, and a lowest-priority thread that only spins.
 * The worker posts each result to its label through Invoke and aborts the spinning thread when it
 * finishes; Stop, or closing the form, aborts both threads.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Management;
using System.Threading;
using System.Windows.Forms;

using Cylerio.NETXP.Wrappers;
using Cylerio.NETXP.Controls;
using Cylerio.XMark.Plugins;

namespace Cylerio.XMark.Diag
{
	/// <summary>
	/// Diagnostic test entry point for the host. It has no settings of its own, and the form does
	/// all of the measuring.
	/// </summary>
	public class HDDSeek : Cylerio.XMark.Plugins.IDiagTest
	{
		PluginInfo plgInfo;
		DiagTestInfo testInfo;

		public HDDSeek()
		{
			testInfo.Category = "Hard Drive";
			testInfo.Name = "Seek Time";
			testInfo.Description = "This test finds the seek time of your hard drive.";
		}

		#region IDiagTest Members

		public void Run()
		{
			// The form is shown without an owner, and the using block disposes it once the dialog
			// closes.
			using (HDDSeekFrm frm = new HDDSeekFrm())
				frm.ShowDialog();
		}

		public Cylerio.XMark.Plugins.DiagTestInfo TestInfo
		{
			get
			{
				return testInfo;
			}
		}

		#endregion

		#region IPlugin Members

		/// <summary>
		/// Reads return null and writes are ignored, so LoadSettings and SaveSettings below have
		/// nothing to persist.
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

		public void SetPluginInfo(PluginInfo info)
		{
			plgInfo = info;
		}

		public void GetPluginInfo(out PluginInfo info)
		{
			info = plgInfo;
		}

		public void SaveSettings()
		{
		}

		#endregion
	}

	/// <summary>
	/// Holds the drive list, the two test threads and the five results in fields that both threads
	/// share. ThreadProc writes the results, and the UI thread reads them only through the Invoke
	/// calls.
	/// </summary>
	internal class HDDSeekFrm : Form
	{
		/// <summary>
		/// Drives enter drv and comboBox1 together and in the same order, so a combo index selects
		/// the matching Drive. number counts every WMI instance, including the ones that failed to
		/// load.
		/// </summary>
		struct Drive
		{
			public string id;
			public ulong capacity;
			public uint bytesPerSector;
			public uint number;
			public ulong tracks;

		}

		const int FILE_BEGIN = 0;
		/// <summary>
		/// With FILE_FLAG_NO_BUFFERING, reads bypass the system file cache, so a repeated offset
		/// still reaches the disk instead of being answered from memory.
		/// </summary>
		const int FILE_FLAG_NO_BUFFERING = 0x20000000;
		const int FILE_FLAG_RANDOM_ACCESS = 0x10000000;

		/// <summary>
		/// Raw handle stored as an int. Each pass reopens it, and it is cast back to IntPtr for
		/// CloseHandle.
		/// </summary>
		int handle;

		ArrayList drv;
		private Cylerio.NETXP.Controls.XPButton button1;
		private System.ComponentModel.IContainer components;
		private Cylerio.NETXP.Controls.XPButton button2;
		private System.Threading.Thread thr;
		private System.Threading.Thread idle;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.ComboBox comboBox1;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Label label6;
		/// <summary>
		/// Results in milliseconds. ThreadProc zeroes them at the start of every run.
		/// </summary>
		double tfull, ttrack, taverage, thalf, tqtr;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.Windows.Forms.Label txtAvg;
		private System.Windows.Forms.Label txtQtr;
		private System.Windows.Forms.Label txtHalf;
		private System.Windows.Forms.Label txtTrack;
		private System.Windows.Forms.Label txtFull;
		private System.Windows.Forms.Label lblAverage;
		private System.Windows.Forms.Label lblQuarter;
		private System.Windows.Forms.Label lblHalf;
		private System.Windows.Forms.Label lblTrack;
		private System.Windows.Forms.Label lblFull;


		public HDDSeekFrm()
		{
			InitializeComponent();

			handle = 0;
			drv = new ArrayList();
			taverage = thalf = tqtr = tfull = ttrack = 0.0;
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

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(HDDSeekFrm));
			this.button1 = new Cylerio.NETXP.Controls.XPButton();
			this.button2 = new Cylerio.NETXP.Controls.XPButton();
			this.label2 = new System.Windows.Forms.Label();
			this.comboBox1 = new System.Windows.Forms.ComboBox();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.txtAvg = new System.Windows.Forms.Label();
			this.txtQtr = new System.Windows.Forms.Label();
			this.txtHalf = new System.Windows.Forms.Label();
			this.txtTrack = new System.Windows.Forms.Label();
			this.txtFull = new System.Windows.Forms.Label();
			this.lblAverage = new System.Windows.Forms.Label();
			this.lblQuarter = new System.Windows.Forms.Label();
			this.lblHalf = new System.Windows.Forms.Label();
			this.lblTrack = new System.Windows.Forms.Label();
			this.lblFull = new System.Windows.Forms.Label();
			this.label6 = new System.Windows.Forms.Label();
			this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
			this.groupBox1.SuspendLayout();
			this.SuspendLayout();
			// 
			// button1
			// 
			this.button1.Anchor = (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left);
			this.button1.Image = ((System.Drawing.Image)(resources.GetObject("button1.Image")));
			this.button1.Location = new System.Drawing.Point(8, 256);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(96, 23);
			this.button1.TabIndex = 1;
			this.button1.Text = "Run &Test";
			this.toolTip1.SetToolTip(this.button1, "Click to begin the test.");
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// button2
			// 
			this.button2.Anchor = (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right);
			this.button2.Enabled = false;
			this.button2.Image = ((System.Drawing.Image)(resources.GetObject("button2.Image")));
			this.button2.Location = new System.Drawing.Point(128, 256);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size(96, 23);
			this.button2.TabIndex = 2;
			this.button2.Text = "&Stop";
			this.toolTip1.SetToolTip(this.button2, "Stops the test in progress.");
			this.button2.Click += new System.EventHandler(this.button2_Click);
			// 
			// label2
			// 
			this.label2.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label2.Location = new System.Drawing.Point(8, 8);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(216, 16);
			this.label2.TabIndex = 5;
			this.label2.Text = "Choose a drive:";
			// 
			// comboBox1
			// 
			this.comboBox1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.comboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBox1.Location = new System.Drawing.Point(8, 24);
			this.comboBox1.Name = "comboBox1";
			this.comboBox1.Size = new System.Drawing.Size(216, 21);
			this.comboBox1.TabIndex = 0;
			this.toolTip1.SetToolTip(this.comboBox1, "Choose a hard drive to test.");
			this.comboBox1.SelectedIndexChanged += new System.EventHandler(this.comboBox1_SelectedIndexChanged);
			// 
			// groupBox1
			// 
			this.groupBox1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.groupBox1.Controls.Add(this.txtAvg);
			this.groupBox1.Controls.Add(this.txtQtr);
			this.groupBox1.Controls.Add(this.txtHalf);
			this.groupBox1.Controls.Add(this.txtTrack);
			this.groupBox1.Controls.Add(this.txtFull);
			this.groupBox1.Controls.Add(this.lblAverage);
			this.groupBox1.Controls.Add(this.lblQuarter);
			this.groupBox1.Controls.Add(this.lblHalf);
			this.groupBox1.Controls.Add(this.lblTrack);
			this.groupBox1.Controls.Add(this.lblFull);
			this.groupBox1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.groupBox1.Location = new System.Drawing.Point(8, 56);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(216, 152);
			this.groupBox1.TabIndex = 7;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Statistics";
			// 
			// txtAvg
			// 
			this.txtAvg.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.txtAvg.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.txtAvg.Location = new System.Drawing.Point(128, 120);
			this.txtAvg.Name = "txtAvg";
			this.txtAvg.Size = new System.Drawing.Size(80, 23);
			this.txtAvg.TabIndex = 12;
			this.txtAvg.Text = "0 ms";
			this.txtAvg.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// txtQtr
			// 
			this.txtQtr.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.txtQtr.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.txtQtr.Location = new System.Drawing.Point(128, 96);
			this.txtQtr.Name = "txtQtr";
			this.txtQtr.Size = new System.Drawing.Size(80, 23);
			this.txtQtr.TabIndex = 11;
			this.txtQtr.Text = "0 ms";
			this.txtQtr.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// txtHalf
			// 
			this.txtHalf.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.txtHalf.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.txtHalf.Location = new System.Drawing.Point(128, 72);
			this.txtHalf.Name = "txtHalf";
			this.txtHalf.Size = new System.Drawing.Size(80, 23);
			this.txtHalf.TabIndex = 10;
			this.txtHalf.Text = "0 ms";
			this.txtHalf.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// txtTrack
			// 
			this.txtTrack.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.txtTrack.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.txtTrack.Location = new System.Drawing.Point(128, 48);
			this.txtTrack.Name = "txtTrack";
			this.txtTrack.Size = new System.Drawing.Size(80, 23);
			this.txtTrack.TabIndex = 9;
			this.txtTrack.Text = "0 ms";
			this.txtTrack.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// txtFull
			// 
			this.txtFull.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.txtFull.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.txtFull.Location = new System.Drawing.Point(128, 24);
			this.txtFull.Name = "txtFull";
			this.txtFull.Size = new System.Drawing.Size(80, 23);
			this.txtFull.TabIndex = 8;
			this.txtFull.Text = "0 ms";
			this.txtFull.TextAlign = System.Drawing.ContentAlignment.TopRight;
			this.txtFull.Click += new System.EventHandler(this.txtFull_Click);
			// 
			// lblAverage
			// 
			this.lblAverage.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.lblAverage.Location = new System.Drawing.Point(8, 120);
			this.lblAverage.Name = "lblAverage";
			this.lblAverage.TabIndex = 5;
			this.lblAverage.Text = "Average Seek:";
			// 
			// lblQuarter
			// 
			this.lblQuarter.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.lblQuarter.Location = new System.Drawing.Point(8, 96);
			this.lblQuarter.Name = "lblQuarter";
			this.lblQuarter.Size = new System.Drawing.Size(112, 23);
			this.lblQuarter.TabIndex = 4;
			this.lblQuarter.Text = "1/4 Disk Seek:";
			// 
			// lblHalf
			// 
			this.lblHalf.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.lblHalf.Location = new System.Drawing.Point(8, 72);
			this.lblHalf.Name = "lblHalf";
			this.lblHalf.Size = new System.Drawing.Size(112, 23);
			this.lblHalf.TabIndex = 2;
			this.lblHalf.Text = "1/2 Disk Seek:";
			// 
			// lblTrack
			// 
			this.lblTrack.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.lblTrack.Location = new System.Drawing.Point(8, 48);
			this.lblTrack.Name = "lblTrack";
			this.lblTrack.Size = new System.Drawing.Size(112, 23);
			this.lblTrack.TabIndex = 1;
			this.lblTrack.Text = "Track-to-Track Seek:";
			// 
			// lblFull
			// 
			this.lblFull.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.lblFull.Location = new System.Drawing.Point(8, 24);
			this.lblFull.Name = "lblFull";
			this.lblFull.Size = new System.Drawing.Size(112, 23);
			this.lblFull.TabIndex = 0;
			this.lblFull.Text = "Full Seek:";
			// 
			// label6
			// 
			this.label6.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.label6.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label6.Location = new System.Drawing.Point(8, 216);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(216, 32);
			this.label6.TabIndex = 10;
			this.label6.Text = "Please close all running programs, especially system tray programs.";
			this.toolTip1.SetToolTip(this.label6, "Please close all running programs. Also, disable screen savers and power saving" +
				" features. Close background programs running in the system tray, especially softw" +
				"are cooling programs and monitoring programs.");
			// 
			// HDDSeekFrm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(234, 290);
			this.Controls.Add(this.label6);
			this.Controls.Add(this.groupBox1);
			this.Controls.Add(this.comboBox1);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.button2);
			this.Controls.Add(this.button1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "HDDSeekFrm";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Hard Disk Seek Time Test";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.HDDSeekFrm_Closing);
			this.Load += new System.EventHandler(this.HDDSeekFrm_Load);
			this.groupBox1.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		private void HDDSeekFrm_Load(object sender, System.EventArgs e)
		{
			// Only NT-family systems enumerate drives; every other platform gets a warning and the
			// form closes.
			if( Environment.OSVersion.Platform == PlatformID.Win32NT )
			{
				int i=0;

				// Each Win32_DiskDrive instance is one physical disk. Its Name is the device path
				// that ThreadProc later passes to CreateFile.
				ManagementClass cl = new ManagementClass("Win32_DiskDrive");

				foreach (ManagementObject drive in cl.GetInstances())
				{
					try
					{
						Drive d = new Drive();

						// A missing WMI property (ToString on null) or a failed parse throws
						// before Add, so that drive is skipped after a message box.
						d.bytesPerSector = UInt32.Parse(drive["BytesPerSector"].ToString());
						d.capacity = UInt64.Parse(drive["Size"].ToString());
						d.id = drive["Name"].ToString();
						d.number = (uint)i;
						d.tracks = UInt64.Parse(drive["TotalTracks"].ToString());

						drv.Add(d);
						comboBox1.Items.Add(drive["Caption"].ToString());
					}
					catch (Exception ex)
					{
						MessageBox.Show(this, ex.Message, ex.Source);
					}
					i++;
				}

				try
				{
					// Throws when no drive was listed. The error is swallowed and the selection
					// stays at -1, which button1_Click rejects.
					comboBox1.SelectedIndex = 0;
				}
				catch (Exception)
				{
				}
			}
			else 
			{
				MessageBox.Show(this, "This test cannot run on Windows 98/Me. To run this test, upgrade to Windows 2000 or XP.", "Windows 98/Me", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				Close();
			}
		}

		private void ThreadProc()
		{
			// Zeroed here so that a second run in the same form starts clean.
			taverage = thalf = tqtr = tfull = ttrack = 0.0;
			double start, end, tseek;
			double seekTotal = 0;
			int cnt = 0;
			// Each read fills only the first 65,536 bytes of this 3 MiB buffer.
			byte[] b = new byte[3145728];
			Random rnd = new Random();

            // The combo box belongs to the UI thread, so its index is read through Invoke. Invoke
            // blocks this worker until the UI thread answers.
            Drive d = (Drive)drv[(int)Invoke(new Func<int>(() => comboBox1.SelectedIndex))];
			// Offsets are 512-byte aligned because FILE_FLAG_NO_BUFFERING requires sector-aligned
			// positions and lengths. Example: capacity 80,000,000,000 gives fullRange =
			// 80,000,000,000 − 1,048,576 = 79,998,951,424, so a 64 KiB read never runs past the
			// end.
			ulong fullRange = d.capacity / 512 * 512 - 1048576;
			// One track's worth of bytes. Example: 80,000,000,000 / 2,000,000 tracks = 40,000,
			// rounded down to 39,936.
			ulong trackRange = d.capacity / d.tracks / 512 * 512;
			ulong halfRange = d.capacity / 2 / 512 * 512;
			ulong quarterRange = d.capacity / 4 / 512 * 512;

			// FULL SEEK
			int j, k;
			// Five passes of 300 reads per seek pattern. Each pass opens and closes the drive, so
			// timing starts on a fresh handle.
			for (j=5; j>0; j--)
			{
				// int.MinValue has the bit pattern 0x80000000 (GENERIC_READ). Share mode 3 allows
				// read and write sharing, and creation mode 3 is OPEN_EXISTING.
				handle = (int)Win32.CreateFile(d.id, int.MinValue, 3, IntPtr.Zero, 3, FILE_FLAG_NO_BUFFERING | FILE_FLAG_RANDOM_ACCESS, IntPtr.Zero);
				// INVALID_HANDLE_VALUE (no administrator rights, say): every read would fail at once,
				// so the test stops with a message instead of reporting those times.
				if (handle == -1)
				{
					// The message and the button reset run on the UI thread. The return skips
					// every later pattern, and thr stays set, so closing the form still runs the
					// Stop handler.
					Invoke(new MethodInvoker(delegate { MessageBox.Show(this, "The drive could not be opened. Run this test as an administrator.", "Error"); button2.Enabled = false; button1.Enabled = true; }));
					idle.Abort();
					return;
				}

				start = Environment.TickCount + 1; //Avoid divide-by-zero problems 
				for (k=0; k<300; k++)
				{
					// rnd.NextDouble scales to a sector index from 0 to n−1, kept as a long so that
					// drives of 2^31 sectors (about 1 TiB of 512-byte sectors) and more fit.
					Win32.SetFilePointerEx(handle, (long)(rnd.NextDouble() * (fullRange/512)) * 512L, 0, FILE_BEGIN);
					Win32.ReadFile(handle, b, 65536, ref cnt, 0);
				}
				// Environment.TickCount counts whole milliseconds, so each pass time is an integer
				// count of milliseconds.
				end = Environment.TickCount;
				Win32.CloseHandle((IntPtr)handle);

				// 1500 is 300 reads × 5 passes, so the five summed passes give the mean
				// milliseconds per read. Example: passes of 3000 ms each give 2 each, which sums
				// to 10 ms.
				tseek = (end - start) / 1500;
				seekTotal += tseek;
			}
			// Both decimal and double Math.Round default to round-half-to-even.
			tfull = (double)Math.Round((decimal)seekTotal, 1);
			// The label shows the value with " ms" appended, for example "10 ms" or "9.8 ms".
			Invoke(new MethodInvoker(delegate { txtFull.Text = tfull + " ms"; }));

			// TRACK-TO-TRACK SEEK
			seekTotal = 0;

			for (j=5; j>0; j--)
			{
				// Unlike the full-seek pass, this pass opens without FILE_FLAG_RANDOM_ACCESS.
				handle = (int)Win32.CreateFile(d.id, int.MinValue, 3, IntPtr.Zero, 3, FILE_FLAG_NO_BUFFERING, IntPtr.Zero);

				start = Environment.TickCount + 1;
				for (k=0; k<300; k++)
				{
					// Offsets stay within the first trackRange bytes of the drive. Example:
					// trackRange 39,936 gives rnd.Next(78), so offsets run from 0 to 77 × 512 =
					// 39,424.
					Win32.SetFilePointerEx(handle, rnd.Next(((int)(trackRange/512))) * 512L, 0, FILE_BEGIN);
					Win32.ReadFile(handle, b, 65536, ref cnt, 0);
				}
				end = Environment.TickCount;
				Win32.CloseHandle((IntPtr)handle);

				tseek = (end - start) / 1500;
				seekTotal += tseek;
			}
			ttrack = (double)Math.Round((decimal)seekTotal, 1);
			Invoke(new MethodInvoker(delegate { txtTrack.Text = ttrack + " ms"; }));

			// 1/2 DISK SEEK
			seekTotal = 0;

			for (j=5; j>0; j--)
			{
				handle = (int)Win32.CreateFile(d.id, int.MinValue, 3, IntPtr.Zero, 3, FILE_FLAG_NO_BUFFERING, IntPtr.Zero);

				start = Environment.TickCount + 1;
				for (k=0; k<300; k++)
				{
					// Offsets stay within the first half of the drive, so a seek spans at most
					// half the disk.
					Win32.SetFilePointerEx(handle, (long)(rnd.NextDouble() * (halfRange/512)) * 512L, 0, FILE_BEGIN);
					Win32.ReadFile(handle, b, 65536, ref cnt, 0);
				}
				end = Environment.TickCount;
				Win32.CloseHandle((IntPtr)handle);

				tseek = (end - start) / 1500;
				seekTotal += tseek;
			}
			thalf = Math.Round(seekTotal, 1);
			Invoke(new MethodInvoker(delegate { txtHalf.Text = thalf + " ms"; }));

			// 1/4 DISK SEEK
			seekTotal = 0;

			for (j=5; j>0; j--)
			{
				handle = (int)Win32.CreateFile(d.id, int.MinValue, 3, IntPtr.Zero, 3, FILE_FLAG_NO_BUFFERING, IntPtr.Zero);

				start = Environment.TickCount + 1;
				for (k=0; k<300; k++)
				{
					// Offsets stay within the first quarter of the drive.
					Win32.SetFilePointerEx(handle, (long)(rnd.NextDouble() * (quarterRange/512)) * 512L, 0, FILE_BEGIN);
					Win32.ReadFile(handle, b, 65536, ref cnt, 0);
				}
				end = Environment.TickCount;
				Win32.CloseHandle((IntPtr)handle);

				tseek = (end - start) / 1500;
				seekTotal += tseek;
			}
			tqtr = Math.Round(seekTotal, 1);
			Invoke(new MethodInvoker(delegate { txtQtr.Text = tqtr + " ms"; }));

			// AVERAGE
			taverage = (tfull + thalf + tqtr + (ttrack + 4.6) ) / 5;	
			Invoke(new MethodInvoker(delegate { txtAvg.Text = taverage + " ms"; }));
			
			// The buttons are reset before the idle thread is aborted, so Run Test is available
			// again as soon as the results are shown.
			Invoke(new MethodInvoker(delegate { button2.Enabled = false; button1.Enabled = true; }));
			
			// The idle thread ends here, where the drive cannot be opened, or when button2 or
			// closing the form aborts it.
			idle.Abort();
		}

		/// <summary>
		/// Loops forever on throwaway arithmetic; it ends only through Abort.
		/// </summary>
		private void IdleProcess()
		{
            // This reads the selected index through Invoke in the same way ThreadProc does.
            Drive d = (Drive)drv[(int)Invoke(new Func<int>(() => comboBox1.SelectedIndex))];

			while (true)
			{
				int j, k;
				j=0;		j+=5;j-=3;j++;j/=2;j*=33;j=0;j=0;
				for (k=0; k<9; k=k-2+3) { }
				j=0;		j+=5;j-=3;j++;j/=2;j*=33;j=0;j=0;
				for (k=0; k<9; k=k-2+3) { }
			}
		}

		/// <summary>
		/// Starts one measurement run. Both threads are created new on each click, and their
		/// references replace any earlier ones.
		/// </summary>
		private void button1_Click(object sender, System.EventArgs e)
		{
			// Reached when enumeration listed no drives, or all of them failed.
			if (comboBox1.SelectedIndex<0)
			{
				MessageBox.Show(this, "Please select a drive from the list.", "Error");
				return;
			}
			button2.Enabled = true;
			button1.Enabled = false;

			thr = new Thread(new ThreadStart(ThreadProc));
			// At Highest priority, the timing loop preempts normal-priority work on the machine.
			thr.Priority = ThreadPriority.Highest;

			idle = new Thread(new ThreadStart(IdleProcess));

			thr.Start();
			// The priority is set after thr has already started, just before idle starts.
			idle.Priority = ThreadPriority.Lowest; //Should be lower than IDLE_PRIORITY_CLASS
			// The spinner at Lowest priority takes CPU time only when nothing else is ready to
			// run.
			idle.Start();
		}

		private void HDDSeekFrm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// A test still running is stopped as Stop stops it, so no thread outlives the form.
			if (thr != null)
				button2_Click(sender, e);
		}

		/// <summary>
		/// Aborts both threads and clears their references, so a later Closing sees thr as null and
		/// does nothing.
		/// </summary>
		private void button2_Click(object sender, System.EventArgs e)
		{
			button2.Enabled = false;
			button1.Enabled = true;
			thr.Abort();
			thr = null;

			idle.Abort();
			idle = null;
		}

		private void comboBox1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
		}

		private void txtFull_Click(object sender, System.EventArgs e)
		{
		}

		private void linkLabel3_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
		}

		private void linkLabel5_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
		}

		private void linkLabel4_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
		}

		private void linkLabel6_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
		}

		private void linkLabel1_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
		}

		private void linkLabel2_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
		}

		private void linkLabel7_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			// Process.Start hands the address to the shell, which opens it with the registered
			// handler.
			System.Diagnostics.Process.Start("http://www.disktools.example/DiskSpeed32/");
		}

	}
}
