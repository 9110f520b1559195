/*
 * Hosts a two-page wizard: the first page holds a Systems control for choosing systems, and the
 * second holds a Testing control. Entering the second page checks the selection and, if it is
 * valid, gives Testing the host settings and this form before calling Init. The form also applies
 * MinimumSize and MaximumSize to interactive resizing by answering the window's min/max size query
 * itself. Systems are freed when the form closes.
 */
using System;
using System.Drawing;
using Cylerio.XMark.Plugins;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Cylerio.NETXP.Utility;
using Cylerio.NETXP.Controls;

namespace Cylerio.XMark.Bmark
{
	internal class BmarkWizardForm : Wizard
	{
		private System.Windows.Forms.TabPage tabPage2;
		private System.Windows.Forms.ImageList imageList1;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.TabPage tabPage3;
		private System.Windows.Forms.Panel xPanel1;
		private System.Windows.Forms.Panel xPanel2;
		private Systems systems1;
		private Testing testing1;
		private IMainForm mainForm = null;
		
		#region MinMax resize

		/// <summary>
		/// Declared as a struct, so it gets C#'s default sequential layout and its two ints marshal
		/// in order.
		/// </summary>
		private struct POINTAPI 
		{
			public int x;
			public int y;
		}

		/// <summary>
		/// Marshal copies fields by position, so this field order must stay as it is.
		/// </summary>
		private struct MINMAXINFO 
		{
			public POINTAPI ptReserved;
			public POINTAPI ptMaxSize;
			public POINTAPI ptMaxPosition;
			public POINTAPI ptMinTrackSize;
			public POINTAPI ptMaxTrackSize;
		}


		/// <summary>
		/// Reads the structure from lParam, replaces only the track sizes and writes it back. An
		/// empty Size keeps the system default, so MinimumSize 584x520 sets ptMinTrackSize to
		/// (584,520) while an unset MaximumSize leaves ptMaxTrackSize alone.
		/// </summary>
		private void GetMinMaxInfoHelper(ref Message m)
		{
			MINMAXINFO mmi = (MINMAXINFO)m.GetLParam(typeof(MINMAXINFO));

			if(!this.MinimumSize.IsEmpty)
			{
				mmi.ptMinTrackSize.x = this.MinimumSize.Width;
				mmi.ptMinTrackSize.y = this.MinimumSize.Height;
			}
			if(!this.MaximumSize.IsEmpty)
			{
				mmi.ptMaxTrackSize.x = this.MaximumSize.Width;
				mmi.ptMaxTrackSize.y = this.MaximumSize.Height;
			}

			Marshal.StructureToPtr(mmi, m.LParam, true);
			// A zero result reports the message as handled.
			m.Result = IntPtr.Zero;
		}


		protected override void WndProc(ref Message m)
		{
			// This message is handled completely here, and base.WndProc is not called for it.
			if (m.Msg == 0x0024)
			{
				GetMinMaxInfoHelper(ref m);
				return;
			}
			base.WndProc (ref m);
		}
		#endregion

		public BmarkWizardForm()
		{
			InitializeComponent();
			
		}


		/// <summary>
		/// Chains to the parameterless constructor so that systems1 exists before its mainForm is
		/// set.
		/// </summary>
		public BmarkWizardForm(IMainForm frm) : this()
		{
			mainForm = frm;
			systems1.mainForm = mainForm;
		}



		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing && components != null )
				components.Dispose();
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(BmarkWizardForm));
			this.tabPage2 = new System.Windows.Forms.TabPage();
			this.xPanel1 = new System.Windows.Forms.Panel();
			this.systems1 = new Cylerio.XMark.Bmark.Systems();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.tabPage3 = new System.Windows.Forms.TabPage();
			this.xPanel2 = new System.Windows.Forms.Panel();
			this.testing1 = new Cylerio.XMark.Bmark.Testing();
			this.WizardPages.SuspendLayout();
			this.tabPage2.SuspendLayout();
			this.xPanel1.SuspendLayout();
			this.tabPage3.SuspendLayout();
			this.xPanel2.SuspendLayout();
			// 
			// TitlePanel
			// 
			this.TitlePanel.DockPadding.All = 8;
			this.TitlePanel.Name = "TitlePanel";
			// 
			// ProductLogo
			// 
			this.ProductLogo.Name = "ProductLogo";
			// 
			// PageTitle
			// 
			this.PageTitle.Name = "PageTitle";
			this.PageTitle.Text = "System Testing Wizard";
			// 
			// Separator
			// 
			this.Separator.Name = "Separator";
			// 
			// WizardLogo
			// 
			this.WizardLogo.Image = ((System.Drawing.Bitmap)(resources.GetObject("WizardLogo.Image")));
			this.WizardLogo.Name = "WizardLogo";
			// 
			// LowerPanel
			// 
			this.LowerPanel.Location = new System.Drawing.Point(0, 446);
			this.LowerPanel.Name = "LowerPanel";
			this.LowerPanel.Paint += new System.Windows.Forms.PaintEventHandler(this.LowerPanel_Paint);
			this.LowerPanel.DoubleClick += new System.EventHandler(this.LowerPanel_DoubleClick);
			// 
			// CancelBtn
			// 
			this.CancelBtn.Name = "CancelBtn";
			// 
			// NextButton
			// 
			this.NextButton.Name = "NextButton";
			this.NextButton.Click += new System.EventHandler(this.NextButton_Click);
			// 
			// BackButton
			// 
			this.BackButton.Name = "BackButton";
			// 
			// WizardPages
			// 
			this.WizardPages.Controls.Add(this.tabPage2);
			this.WizardPages.Controls.Add(this.tabPage3);
			this.WizardPages.Name = "WizardPages";
			this.WizardPages.Size = new System.Drawing.Size(576, 388);
			this.WizardPages.SelectedIndexChanged += new System.EventHandler(this.WizardPages_SelectedIndexChanged);
			// 
			// EtchedLine
			// 
			this.EtchedLine.Location = new System.Drawing.Point(0, 438);
			this.EtchedLine.Name = "EtchedLine";
			// 
			// OKBtn
			// 
			this.OKBtn.Name = "OKBtn";
			// 
			// tabPage2
			// 
			this.tabPage2.Controls.Add(this.xPanel1);
			this.tabPage2.Location = new System.Drawing.Point(4, 22);
			this.tabPage2.Name = "tabPage2";
			this.tabPage2.Size = new System.Drawing.Size(568, 362);
			this.tabPage2.TabIndex = 1;
			this.tabPage2.Text = "Choose Systems";
			// 
			// xPanel1
			// 
			this.xPanel1.Controls.Add(this.systems1);
			this.xPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.xPanel1.Location = new System.Drawing.Point(0, 0);
			this.xPanel1.Name = "xPanel1";
			this.xPanel1.Size = new System.Drawing.Size(568, 362);
			this.xPanel1.TabIndex = 0;
			// 
			// systems1
			// 
			this.systems1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.systems1.DockPadding.All = 16;
			this.systems1.Location = new System.Drawing.Point(0, 0);
			this.systems1.Name = "systems1";
			this.systems1.Size = new System.Drawing.Size(568, 362);
			this.systems1.TabIndex = 0;
			// 
			// imageList1
			// 
			this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// tabPage3
			// 
			this.tabPage3.Controls.Add(this.xPanel2);
			this.tabPage3.Location = new System.Drawing.Point(4, 22);
			this.tabPage3.Name = "tabPage3";
			this.tabPage3.Size = new System.Drawing.Size(568, 298);
			this.tabPage3.TabIndex = 2;
			this.tabPage3.Text = "Performance Tests";
			// 
			// xPanel2
			// 
			this.xPanel2.Controls.Add(this.testing1);
			this.xPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.xPanel2.Location = new System.Drawing.Point(0, 0);
			this.xPanel2.Name = "xPanel2";
			this.xPanel2.Size = new System.Drawing.Size(568, 298);
			this.xPanel2.TabIndex = 0;
			// 
			// testing1
			// 
			this.testing1.BackColor = System.Drawing.SystemColors.Control;
			this.testing1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.testing1.DockPadding.All = 16;
			this.testing1.Location = new System.Drawing.Point(0, 0);
			this.testing1.Name = "testing1";
			this.testing1.Size = new System.Drawing.Size(568, 298);
			this.testing1.TabIndex = 0;
			// 
			// BmarkWizardForm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(576, 486);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MinimumSize = new System.Drawing.Size(584, 520);
			this.Name = "BmarkWizardForm";
			this.Text = "System Testing Wizard";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.BmarkWizardForm_Closing);
			this.Load += new System.EventHandler(this.BmarkWizardForm_Load);
			this.WizardPages.ResumeLayout(false);
			this.tabPage2.ResumeLayout(false);
			this.xPanel1.ResumeLayout(false);
			this.tabPage3.ResumeLayout(false);
			this.xPanel2.ResumeLayout(false);
		}
		#endregion

		private void BmarkWizardForm_Load(object sender, System.EventArgs e)
		{
		}

		private void xpButton1_Click(object sender, System.EventArgs e)
		{
		}

		private void NextButton_Click(object sender, System.EventArgs e)
		{
		
		}

		private void treeView1_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
		{
		}

		private void BmarkWizardForm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			systems1.FreeSystems();
		}

		/// <summary>
		/// Index 1 is the Performance Tests page. If the selection is invalid, the wizard returns
		/// to page 0 and Testing is not initialized. Otherwise Init runs again with fresh settings
		/// each time the page is entered.
		/// </summary>
		private void WizardPages_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			NextButton.Enabled = true;
			if(WizardPages.SelectedIndex == 1)
			{
				if(!systems1.IsValid())
				{
					WizardPages.SelectedIndex=0;
					Msg.Notify(this,Application.ProductName,"Cannot continue. Make sure at least one system exists and is checked. All checked systems must be configured.");
					return;
				}
				// This needs a form built with an IMainForm, because the settings are read from
				// mainForm.
				testing1.Settings = mainForm.GetXMarkSettings();
				testing1.WizForm = this;
				testing1.Init();
			}
		}

		private void LowerPanel_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
		
		}

		private void LowerPanel_DoubleClick(object sender, System.EventArgs e)
		{
			// Acts only when the form is maximized and the tests page is showing.
			if((this.WindowState.Equals(FormWindowState.Maximized)) && (WizardPages.SelectedIndex==1))
				testing1.ToLatin();
		}
	}
}
