using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Reflection;

using Cylerio.XMark.Plugins;
using Cylerio.NETXP.Controls;

namespace Cylerio.XMark.TuneUp
{
	/// <summary>
	/// Implements the IUIPlugin interface of X-Mark Plugins: the System Tune-Up screen on a tab of
	/// the main window, opened by its link and menu item.
	/// </summary>
	public class TuneUp : System.ComponentModel.Component, IUIPlugin
	{
		// X-Mark interface
		IMainForm mainForm;
		PluginInfo thisInfo;

		// X-Mark UI elements
		XPLink link;
		MenuItem mnuitem;
		TabPage page;
		TuneUpControl tuneCtl;

		public TuneUp()
		{
			// Required for Windows Forms Designer support.
			InitializeComponent();
		}

		private void OpenScreen()
		{
			mainForm.GetTabControl().SelectedTab = page;
		}

		#region IUIPlugin Members

		public void Attach(IMainForm mainForm)
		{
			this.mainForm = mainForm;
			WizardBase.MainForm = mainForm;

			// The folders the screen writes into, beside X-Mark.
			foreach (string dir in new string[] {"Temp", "Data", "Reports\\Tune"})
			{
				System.IO.Directory.CreateDirectory(Application.StartupPath + "\\" + dir);
			}

			Image img = Image.FromStream(Assembly.GetExecutingAssembly().GetManifestResourceStream("Cylerio.XMark.TuneUp.TuneUp.png"));
			link = new XPLink();
			link.Text = "System Tune-Up";
			link.Name = "tuneLink1";
			link.Image = img;
			link.LinkClicked += new LinkLabelLinkClickedEventHandler(link_LinkClicked);

			mnuitem = new MenuItem("System &Tune-Up...");
			mnuitem.Shortcut = Shortcut.CtrlU;
			mnuitem.ShowShortcut = true;
			mnuitem.Click += new EventHandler(mnuitem_Click);

			WizardBase.AttachTo(mainForm, link, null, mnuitem);

			// The screen fills a tab after the browser's, and connects the first time it is shown.
			tuneCtl = new TuneUpControl();
			tuneCtl.mainForm = mainForm;
			tuneCtl.Dock = DockStyle.Fill;
			page = new TabPage("System Tune-Up");
			page.Controls.Add(tuneCtl);
			mainForm.GetTabControl().TabPages.Add(page);
			mainForm.GetTabControl().SelectedIndexChanged += new EventHandler(tabControl_SelectedIndexChanged);
		}

		public void Detach()
		{
			WizardBase.DetachFrom(mainForm, link, null, mnuitem);
			mainForm.GetTabControl().SelectedIndexChanged -= new EventHandler(tabControl_SelectedIndexChanged);
			mainForm.GetTabControl().SelectedIndex = 0;
			mainForm.GetTabControl().TabPages.Remove(page);
			page.Dispose();
			this.Dispose();
		}

		#endregion

		#region IPlugin Members

		/// <summary>
		/// This plugin has no settings of its own.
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

		public void SaveSettings()
		{
		}

		public void LoadSettings()
		{
		}

		public void SetPluginInfo(PluginInfo info)
		{
			thisInfo = info;
		}

		public void GetPluginInfo(out PluginInfo info)
		{
			info = thisInfo;
		}

		#endregion

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
		}
		#endregion

		private void tabControl_SelectedIndexChanged(object sender, EventArgs e)
		{
			if (mainForm.GetTabControl().SelectedTab == page)
			{
				tuneCtl.Preload();
			}
		}

		private void link_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			this.OpenScreen();
		}

		private void mnuitem_Click(object sender, EventArgs e)
		{
			this.OpenScreen();
		}
	}
}
