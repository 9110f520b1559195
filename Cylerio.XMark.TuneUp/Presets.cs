/*
 * Shows the presets saved as folders under Tune\Presets in the startup folder, where each folder
 * holds a Preset.xml descriptor and one settings file per tune-up. Presets_Load fills the list
 * from those folders, and the selection handler enables Details, Load and Delete and shows the
 * selected preset's description. Load passes each tune-up file to TuneCtl, Delete and Clear remove
 * folders and then rebuild the list, and Import and Export copy preset folders to or from a folder
 * the user picks. TuneCtl is used by Load, Delete and Clear, and Import and Export read license
 * details through an Owner that implements IMainForm. WndProc holds the window at MinimumSize
 * while it is resized.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Cylerio.NETXP;
using Cylerio.NETXP.Utility;
using Cylerio.XMark.Plugins;
using System.IO;
using System.Collections.Specialized;

namespace Cylerio.XMark.TuneUp
{
	/// <summary>
	/// Summary description for Presets.
	/// </summary>
	internal class Presets : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.Panel panel1;
		/// <summary>
		/// Designer names map to handlers as follows: xpButton2 is Load, xpButton3 is Delete,
		/// xpButton1 is Details and xpButton4 is Clear.
		/// </summary>
		private Cylerio.NETXP.Controls.XPButton xpButton2;
		private Cylerio.NETXP.Controls.XPButton xpButton3;
		private System.Windows.Forms.Label label3;
		private Cylerio.NETXP.Controls.XPButton xpButton4;
		private System.Windows.Forms.ImageList imageList1;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Panel panel2;
		/// <summary>
		/// xpButton5 is Close, xpButton6 is Import and xpButton7 is Export.
		/// </summary>
		private Cylerio.NETXP.Controls.XPButton xpButton5;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.Label label2;
		private Cylerio.NETXP.Controls.XPButton xpButton6;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.Label label5;
		private Cylerio.NETXP.Controls.XPButton xpButton7;
		private Cylerio.NETXP.Controls.XPButton xpButton1;
		private System.Windows.Forms.Label label6;
        /// <summary>
        /// Gives the handlers FindTuneUp, DeserializeConfig and the main form used to report
        /// errors, so the caller assigns it before the Load, Delete or Clear buttons are used.
        /// </summary>
        public TuneUpControl TuneCtl;

		public Presets()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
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

		#region " Windows Form Designer generated code "
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(Presets));
            this.label1 = new System.Windows.Forms.Label();
            this.listView1 = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.panel1 = new System.Windows.Forms.Panel();
            this.xpButton1 = new Cylerio.NETXP.Controls.XPButton();
            this.label6 = new System.Windows.Forms.Label();
            this.xpButton3 = new Cylerio.NETXP.Controls.XPButton();
            this.label3 = new System.Windows.Forms.Label();
            this.xpButton2 = new Cylerio.NETXP.Controls.XPButton();
            this.xpButton4 = new Cylerio.NETXP.Controls.XPButton();
            this.panel2 = new System.Windows.Forms.Panel();
            this.xpButton7 = new Cylerio.NETXP.Controls.XPButton();
            this.label2 = new System.Windows.Forms.Label();
            this.xpButton6 = new Cylerio.NETXP.Controls.XPButton();
            this.xpButton5 = new Cylerio.NETXP.Controls.XPButton();
            this.label4 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Dock = System.Windows.Forms.DockStyle.Top;
            this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.label1.Location = new System.Drawing.Point(8, 8);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(456, 72);
            this.label1.TabIndex = 0;
            this.label1.Text = "Below is a list of the presets you have saved locally. Choose one from the list a" +
                "nd click Load to load the settings defined by the selected preset. The settings " +
                "won\'t be applied until you click Apply Settings on the main window task pane. A" +
                " description of the selected preset is shown below. Click Delete to remove the " +
                "preset from the list. Click Clear to clear the list completely.";
            // 
            // listView1
            // 
            this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2});
            this.listView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listView1.FullRowSelect = true;
            this.listView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.listView1.LargeImageList = this.imageList1;
            this.listView1.Location = new System.Drawing.Point(8, 80);
            this.listView1.MultiSelect = false;
            this.listView1.Name = "listView1";
            this.listView1.Size = new System.Drawing.Size(456, 126);
            this.listView1.SmallImageList = this.imageList1;
            this.listView1.TabIndex = 1;
            this.listView1.View = System.Windows.Forms.View.Details;
            this.listView1.SelectedIndexChanged += new System.EventHandler(this.listView1_SelectedIndexChanged);
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "Date";
            this.columnHeader1.Width = 160;
            // 
            // columnHeader2
            // 
            this.columnHeader2.Text = "Name";
            this.columnHeader2.Width = 160;
            // 
            // imageList1
            // 
            this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.xpButton1);
            this.panel1.Controls.Add(this.label6);
            this.panel1.Controls.Add(this.xpButton3);
            this.panel1.Controls.Add(this.label3);
            this.panel1.Controls.Add(this.xpButton2);
            this.panel1.Controls.Add(this.xpButton4);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.DockPadding.All = 8;
            this.panel1.Location = new System.Drawing.Point(8, 206);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(456, 40);
            this.panel1.TabIndex = 2;
            this.panel1.Paint += new System.Windows.Forms.PaintEventHandler(this.panel1_Paint);
            // 
            // xpButton1
            // 
            this.xpButton1.Dock = System.Windows.Forms.DockStyle.Left;
            this.xpButton1.Enabled = false;
            this.xpButton1.Image = ((System.Drawing.Image)(resources.GetObject("xpButton1.Image")));
            this.xpButton1.Location = new System.Drawing.Point(200, 8);
            this.xpButton1.Name = "xpButton1";
            this.xpButton1.Size = new System.Drawing.Size(88, 24);
            this.xpButton1.TabIndex = 7;
            this.xpButton1.Text = "De&tails";
            this.xpButton1.Click += new System.EventHandler(this.xpButton1_Click);
            // 
            // label6
            // 
            this.label6.Dock = System.Windows.Forms.DockStyle.Left;
            this.label6.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.label6.Location = new System.Drawing.Point(192, 8);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(8, 24);
            this.label6.TabIndex = 6;
            // 
            // xpButton3
            // 
            this.xpButton3.Dock = System.Windows.Forms.DockStyle.Left;
            this.xpButton3.Enabled = false;
            this.xpButton3.Image = ((System.Drawing.Image)(resources.GetObject("xpButton3.Image")));
            this.xpButton3.Location = new System.Drawing.Point(104, 8);
            this.xpButton3.Name = "xpButton3";
            this.xpButton3.Size = new System.Drawing.Size(88, 24);
            this.xpButton3.TabIndex = 4;
            this.xpButton3.Text = "&Delete";
            this.xpButton3.Click += new System.EventHandler(this.xpButton3_Click);
            // 
            // label3
            // 
            this.label3.Dock = System.Windows.Forms.DockStyle.Left;
            this.label3.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.label3.Location = new System.Drawing.Point(96, 8);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(8, 24);
            this.label3.TabIndex = 3;
            // 
            // xpButton2
            // 
            this.xpButton2.Dock = System.Windows.Forms.DockStyle.Left;
            this.xpButton2.Enabled = false;
            this.xpButton2.Image = ((System.Drawing.Image)(resources.GetObject("xpButton2.Image")));
            this.xpButton2.Location = new System.Drawing.Point(8, 8);
            this.xpButton2.Name = "xpButton2";
            this.xpButton2.Size = new System.Drawing.Size(88, 24);
            this.xpButton2.TabIndex = 2;
            this.xpButton2.Text = "&Load";
            this.xpButton2.Click += new System.EventHandler(this.xpButton2_Click);
            // 
            // xpButton4
            // 
            this.xpButton4.Dock = System.Windows.Forms.DockStyle.Right;
            this.xpButton4.Image = ((System.Drawing.Image)(resources.GetObject("xpButton4.Image")));
            this.xpButton4.Location = new System.Drawing.Point(360, 8);
            this.xpButton4.Name = "xpButton4";
            this.xpButton4.Size = new System.Drawing.Size(88, 24);
            this.xpButton4.TabIndex = 8;
            this.xpButton4.Text = "&Clear";
            this.xpButton4.Click += new System.EventHandler(this.xpButton4_Click);
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.xpButton7);
            this.panel2.Controls.Add(this.label2);
            this.panel2.Controls.Add(this.xpButton6);
            this.panel2.Controls.Add(this.xpButton5);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel2.DockPadding.All = 8;
            this.panel2.Location = new System.Drawing.Point(8, 294);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(456, 40);
            this.panel2.TabIndex = 3;
            this.panel2.Paint += new System.Windows.Forms.PaintEventHandler(this.panel2_Paint);
            // 
            // xpButton7
            // 
            this.xpButton7.Dock = System.Windows.Forms.DockStyle.Left;
            this.xpButton7.Image = ((System.Drawing.Image)(resources.GetObject("xpButton7.Image")));
            this.xpButton7.Location = new System.Drawing.Point(104, 8);
            this.xpButton7.Name = "xpButton7";
            this.xpButton7.Size = new System.Drawing.Size(88, 24);
            this.xpButton7.TabIndex = 7;
            this.xpButton7.Text = "&Export...";
            this.xpButton7.Click += new System.EventHandler(this.xpButton7_Click);
            // 
            // label2
            // 
            this.label2.Dock = System.Windows.Forms.DockStyle.Left;
            this.label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.label2.Location = new System.Drawing.Point(96, 8);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(8, 24);
            this.label2.TabIndex = 6;
            // 
            // xpButton6
            // 
            this.xpButton6.Dock = System.Windows.Forms.DockStyle.Left;
            this.xpButton6.Image = ((System.Drawing.Image)(resources.GetObject("xpButton6.Image")));
            this.xpButton6.Location = new System.Drawing.Point(8, 8);
            this.xpButton6.Name = "xpButton6";
            this.xpButton6.Size = new System.Drawing.Size(88, 24);
            this.xpButton6.TabIndex = 5;
            this.xpButton6.Text = "&Import...";
            this.xpButton6.Click += new System.EventHandler(this.xpButton6_Click);
            // 
            // xpButton5
            // 
            this.xpButton5.Dock = System.Windows.Forms.DockStyle.Right;
            this.xpButton5.Image = ((System.Drawing.Image)(resources.GetObject("xpButton5.Image")));
            this.xpButton5.Location = new System.Drawing.Point(360, 8);
            this.xpButton5.Name = "xpButton5";
            this.xpButton5.Size = new System.Drawing.Size(88, 24);
            this.xpButton5.TabIndex = 8;
            this.xpButton5.Text = "&Close";
            this.xpButton5.Click += new System.EventHandler(this.xpButton5_Click);
            // 
            // label4
            // 
            this.label4.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.label4.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.label4.Location = new System.Drawing.Point(8, 254);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(456, 40);
            this.label4.TabIndex = 4;
            this.label4.Text = "Select a preset to view a description of it.";
            // 
            // label5
            // 
            this.label5.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.label5.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.label5.Location = new System.Drawing.Point(8, 246);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(456, 8);
            this.label5.TabIndex = 5;
            // 
            // Presets
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(472, 342);
            this.Controls.Add(this.listView1);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.panel2);
            this.DockPadding.All = 8;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(416, 320);
            this.Name = "Presets";
            this.ShowInTaskbar = false;
            this.Text = "Presets";
            this.Load += new System.EventHandler(this.Presets_Load);
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);

        }
		#endregion

		#region " Win API "
		/// <summary>
		/// Sequential layout keeps x and y in declaration order, so the struct marshals like a
		/// Win32 POINT.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]private struct POINTAPI
		{
			public int x;
			public int y;
		}
		/// <summary>
		/// The five points are declared in the order Windows writes them into the message buffer,
		/// and reordering them would put the tracking sizes into the wrong fields.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]private struct MINMAXINFO
		{
			public POINTAPI ptReserved;  
			public POINTAPI ptMaxSize; 
			public POINTAPI ptMaxPosition; 
			public POINTAPI ptMinTrackSize; 
			public POINTAPI ptMaxTrackSize; 
		} 

		/// <summary>
		/// Applies MinimumSize and MaximumSize as the window's tracking limits. An empty size
		/// leaves the limit Windows supplied.
		/// </summary>
		private void GetMinMaxInfoHelper(ref  Message m)
		{
			MINMAXINFO mmi = (MINMAXINFO)m.GetLParam(typeof(MINMAXINFO));

			if(!MinimumSize.IsEmpty)
			{
				mmi.ptMinTrackSize.x = MinimumSize.Width;
				mmi.ptMinTrackSize.y = MinimumSize.Height;
			}

			if(!MaximumSize.IsEmpty)
			{
				mmi.ptMaxTrackSize.x = MaximumSize.Width;
				mmi.ptMaxTrackSize.y = MaximumSize.Height;
			}
			// The edited copy is written back into the buffer Windows passed in. Without this step
			// the new limits would stay in the local copy only.
			Marshal.StructureToPtr(mmi,m.LParam,true);
			// A zero result tells Windows the message was handled.
			m.Result = IntPtr.Zero;
		}

		/// <summary>
		/// MinimumSize is set to 416 by 320 in InitializeComponent, and this override applies that
		/// limit while the user drags the window edges.
		/// </summary>
		protected override void WndProc(ref  Message m)
		{
			const int WM_GETMINMAXINFO = 0x24;

			switch(m.Msg)
			{
				// This message is answered here and never passed to base.WndProc.
				case WM_GETMINMAXINFO:
					GetMinMaxInfoHelper(ref m);
					break;
				default:
					base.WndProc(ref m);
					break;
			}
		}
		#endregion

		private void panel1_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
		
		}

		/// <summary>
		/// Appends one item per preset folder under Tune\Presets, so callers clear the list before
		/// calling this again to refresh it. A missing Presets folder gives an empty list.
		/// </summary>
		private void Presets_Load(object sender, System.EventArgs e)
		{
			// Disable all buttons until Selection is made
			xpButton1.Enabled = xpButton2.Enabled = xpButton3.Enabled = false;

			// list all Preset folders
			StringCollection names = new StringCollection();
			try
			{
				// GetDirectories throws when the Presets folder is missing, and the outer catch
				// then leaves the name list empty.
				string[] dirs = Directory.GetDirectories(Application.StartupPath + "\\Tune\\Presets");
				foreach(string path in dirs)
				{
					try
					{
						// On a directory path GetFileName returns the last segment, which is the
						// preset's folder name.
						string name = Path.GetFileName(path);
						names.Add(name);
					}
					catch(Exception){}
				}
			}
			catch(Exception){}
			
			// add them all
			try
			{
				foreach(string name in names)
				{
					// A folder whose Preset.xml is missing or unreadable is skipped silently, and
					// the rest are still listed.
					try
					{
						// deserialize
						PresetDesc pd = (PresetDesc)Utility.Deserialize(Application.StartupPath + "\\Tune\\Presets\\" + name + "\\Preset.xml", typeof(PresetDesc));

						// create new item and add it
						string[] columns = new string[]{
														 pd.Date.ToLongDateString() + " " + pd.Date.ToShortTimeString(), 
														 pd.Name};
						// The first string becomes the item text under the Date column and the
						// second becomes the Name subitem. For example, a preset saved at 14:05
						// shows its long date followed by the short time.
						ListViewItem lvi = new ListViewItem(columns);
						// The selection handler reads the PresetDesc back from the Tag; details, load
						// and delete take the preset's folder from the Name, the folder listed here.
						lvi.Tag = pd;
						lvi.Name = name;
						// Index 0 is the first icon in imageList1, and every preset shows that
						// icon.
						lvi.ImageIndex = 0;
						listView1.Items.Add(lvi);
					}
					catch(Exception){}
				}
			}
			catch(Exception){}
		}

		/// <summary>
		/// MultiSelect is false, so at most one item is ever selected.
		/// </summary>
		private void listView1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// Buttons are reset first so that clearing the selection leaves them disabled.
			xpButton1.Enabled = xpButton2.Enabled = xpButton3.Enabled = false;
			label4.Text = "Select a preset to view a description of it.";
			// Selecting a row fills label4 with that preset's description. Clicking empty space
			// leaves Count at 0, so the buttons stay disabled and the prompt text returns.
			if(listView1.SelectedItems != null && listView1.SelectedItems.Count > 0)
			{
				xpButton1.Enabled = xpButton2.Enabled = xpButton3.Enabled = true;
				// The cast works because Presets_Load stores a PresetDesc in every Tag it sets.
				label4.Text = ((PresetDesc)listView1.SelectedItems[0].Tag).Description;
			}
		}

		/// <summary>
		/// Reads SelectedItems[0] without a check, which relies on the button being enabled only
		/// while a row is selected.
		/// </summary>
		private void xpButton1_Click(object sender, System.EventArgs e)
		{
			string locations = "Settings were saved for:" + Environment.NewLine;

			// construct path
			string path = Application.StartupPath + "\\Tune\\Presets\\" + 
				listView1.SelectedItems[0].Name;

			// enumerate tune-ups
			string[] files = Directory.GetFiles(path);
			foreach(string file in files)
			{
				// Every file except the preset's own descriptor holds one tune-up's settings. The
				// match is case-insensitive and on the whole file name, so a file such as
				// "MyPreset.xml" still counts as a tune-up.
				if(!Path.GetFileName(file).ToLower().Equals("preset.xml"))
				{
					locations += "» ";
					// Only the last extension is stripped, and the remaining dots separate the
					// parts of the tune-up name. For example, "Display.Effects.cfg" is listed as
					// "Display - Effects".
					locations += Path.GetFileNameWithoutExtension(file).Replace(".", " - ");
					locations += Environment.NewLine;
				}
			}

			// The box lists one line per tune-up file, each prefixed with "» ", under the heading
			// built above.
			MessageBox.Show(this, 
				locations, 
				"Details",
				MessageBoxButtons.OK, 
				MessageBoxIcon.Information);
		}

		/// <summary>
		/// Loads each tune-up's settings into the current configuration without applying them. Each
		/// file is handled on its own, so one failing tune-up does not stop the others.
		/// </summary>
		private void xpButton2_Click(object sender, System.EventArgs e)
		{
			// The button is enabled only while a row is selected, so index 0 of SelectedIndices
			// exists.
			int index = listView1.SelectedIndices[0];
			try
			{
				// construct path
				string path = Application.StartupPath + "\\Tune\\Presets\\" + 
					listView1.Items[index].Name;

				// enumerate tune-ups
				string[] files = Directory.GetFiles(path);
				foreach(string file in files)
				{
					if(!Path.GetFileName(file).ToLower().Equals("preset.xml"))
					{
						try
						{
							// get name
							string name = Path.GetFileNameWithoutExtension(file).Replace(".", "/");
							ITuneUp tuneUp = TuneCtl.FindTuneUp(name);

							// A reader is opened for each file, and the finally block closes it
							// even when DeserializeConfig throws.
							StreamReader reader = new StreamReader(file);
							try
							{
								// call it properly
								TuneCtl.DeserializeConfig(tuneUp, reader);
							}
							finally
							{
								// close it
								reader.Close();
							}
						}
						catch(Exception ex)
						{
							// A failure on one file is reported at Normal level and the loop moves
							// on to the next file.
							TuneCtl.mainForm.HandleException(ex, ErrorLevel.Normal);
						}
					}
				}
			}
			catch(Exception ex)
			{
				// This catch handles failures outside the per-file loop, such as GetDirectories
				// failing on a missing preset folder.
				TuneCtl.mainForm.HandleException(ex, ErrorLevel.Normal);
			}
		}

		/// <summary>
		/// Deletes the selected preset folder with all its files, then rebuilds the list. The
		/// rebuild leaves nothing selected and the buttons disabled.
		/// </summary>
		private void xpButton3_Click(object sender, System.EventArgs e)
		{
			int index = listView1.SelectedIndices[0];
			try
			{
				// construct path
				string path = Application.StartupPath + "\\Tune\\Presets\\" + 
					listView1.SelectedItems[0].Name;

				// delete folder
				Directory.Delete(path, true);
			}
			catch(Exception ex)
			{
				TuneCtl.mainForm.HandleException(ex, ErrorLevel.Normal);
			}

			// refresh
			listView1.Items.Clear();
			// Presets_Load appends to the list, so the Clear call just above keeps the reload from
			// listing duplicates.
			Presets_Load(sender, e);
		}

		/// <summary>
		/// Every listed preset is attempted. A failed delete is reported and the loop moves on to
		/// the next one.
		/// </summary>
		private void xpButton4_Click(object sender, System.EventArgs e)
		{
			// An empty list only shows a notice and returns without touching the disk.
			if(listView1.Items.Count <= 0)
			{
				Msg.Notify(this, Application.ProductName, "There are no presets to delete.");
				return;
			}
			
			// loop delete
			for(int n = 0 ; n < listView1.Items.Count; n++)
			{
				try
				{
					// construct path
					string path = Application.StartupPath + "\\Tune\\Presets\\" + 
						listView1.Items[n].Name;

					// delete folder
					Directory.Delete(path, true);
				}
				catch(Exception ex)
				{
					TuneCtl.mainForm.HandleException(ex, ErrorLevel.Normal);
				}
			}

			// refresh
			listView1.Items.Clear();
			// After the reload, only presets whose folders survived appear in the list.
			Presets_Load(sender, e);
		}

		private void xpButton5_Click(object sender, System.EventArgs e)
		{
			// Closes the dialog. The list is rebuilt from disk each time Presets_Load runs.
			Close();
		}

		private void panel2_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
		
		}

		private void xpButton7_Click(object sender, System.EventArgs e)
		{
			// check license
			int nCount;
			string strKey;
			// The license check reads its details from the owning form, so the dialog is shown
			// with an Owner that implements IMainForm.
			IMainForm mainForm = Owner as IMainForm;
			mainForm.GetLicenseDetails(out nCount, out strKey);

			// only with a license
			if(strKey != null && strKey.Length > 0)
			{
				// export presets
				string selpath;
				// These flags ask for the newer browse dialog, validation of a typed path, and
				// folders on the file system only.
				BrowseFlags flags = BrowseFlags.BIF_USENEWUI | 
					BrowseFlags.BIF_NEWDIALOGSTYLE |
					BrowseFlags.BIF_VALIDATE |
					BrowseFlags.BIF_RETURNONLYFSDIRS;
				string desc = "Please choose the folder where the preset files are to be found.";
				// BrowseForFolder returns true when the user picks a folder and puts its path in
				// selpath. Cancelling skips the copy.
				if(Utility.BrowseForFolder(this, out selpath, desc, flags))
				{
					// The current directory is set to the startup folder before copying and again
					// afterwards, whether or not a folder was chosen.
					Environment.CurrentDirectory = Application.StartupPath;
					// Only subfolders of Presets are copied, so loose files directly in Presets do
					// not reach the target.
					string[] srcPaths = Directory.GetDirectories(Application.StartupPath + @"\Tune\Presets");
					foreach(string srcpath in srcPaths)
					{
						// Each preset keeps its folder name in the target, and files with the same
						// name are overwritten. Files already in a target folder that are not in
						// the source are left in place.
						Directory.CreateDirectory(selpath + @"\" + Path.GetFileName(srcpath));
						foreach(string file in Directory.GetFiles(srcpath))
						{
							File.Copy(file, selpath + @"\" + Path.GetFileName(srcpath) 
								+ @"\" + Path.GetFileName(file), true);
						}
					}
					// This notice appears only when every copy succeeds, because an exception
					// during the copy skips it.
					Msg.Notify(this, Application.ProductName, "Export completed successfully.");
				}
				Environment.CurrentDirectory = Application.StartupPath;
				return;
			}
			
			// no license
			string strNot = "You cannot export presets in this trial version.";
			// The purchase page opens only when the user answers yes.
			if(Msg.AskIsYes(this, Application.ProductName, strNot + Environment.NewLine + 
				Environment.NewLine + "Would you like to purchase the full version?"))
			{
				System.Diagnostics.Process.Start("http://www.shop.example/webapp");
			}
		}

		private void xpButton6_Click(object sender, System.EventArgs e)
		{
			// check license
			int nCount;
			string strKey;
			IMainForm mainForm = Owner as IMainForm;
			mainForm.GetLicenseDetails(out nCount, out strKey);

			// only with a license
			if(strKey != null && strKey.Length > 0)
			{
				string selpath;
				BrowseFlags flags = BrowseFlags.BIF_USENEWUI | 
					BrowseFlags.BIF_NEWDIALOGSTYLE  |
					BrowseFlags.BIF_VALIDATE |
					BrowseFlags.BIF_RETURNONLYFSDIRS;
				string desc = "Please choose the folder where the preset files are to be found.";
				if(Utility.BrowseForFolder(this, out selpath, desc, flags))
				{
					Environment.CurrentDirectory = Application.StartupPath;
					// Each subfolder of the chosen folder is treated as one preset, and files
					// directly in the chosen folder are not imported.
					string[] srcPaths = Directory.GetDirectories(selpath);
					foreach(string srcpath in srcPaths)
					{
						// Imported folders are merged into the local presets the same way. A
						// folder without a readable Preset.xml is copied but does not appear in
						// the reloaded list.
						Directory.CreateDirectory(Application.StartupPath + @"\Tune\Presets\" + Path.GetFileName(srcpath));
						foreach(string file in Directory.GetFiles(srcpath))
						{
							File.Copy(file, Application.StartupPath + @"\Tune\Presets\" + Path.GetFileName(srcpath) 
								+ @"\" + Path.GetFileName(file), true);
						}
					}
					// The list is rebuilt from disk, so imported presets with a readable
					// Preset.xml show up next to the existing ones.
					listView1.Items.Clear();
					Presets_Load(sender, e);
				}
				Environment.CurrentDirectory = Application.StartupPath;
				return;
			}
			
			// no license
			string strNot = "You cannot import presets in this trial version.";
			if(Msg.AskIsYes(this, Application.ProductName, strNot + Environment.NewLine + 
				Environment.NewLine + "Would you like to purchase the full version?"))
			{
				System.Diagnostics.Process.Start("http://www.shop.example/webapp");
			}
		}
	}
}
