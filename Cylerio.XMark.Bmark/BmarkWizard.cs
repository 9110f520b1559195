/*
 * Adds a performance-testing entry to the host application as a plugin, with two links and a
 * Ctrl+T menu item that each open the same wizard dialog modally. Attach must run first: it stores
 * the host form, sets the shared static WizardBase.MainForm, builds the three controls and
 * registers them through WizardBase.AttachTo. It then builds a test information cache, and any
 * failure there goes to the host at Ignore level. Detach passes the same three control instances
 * to DetachFrom and then disposes this component.
 */
using System;
using System.Drawing;
using System.Reflection;
using Cylerio.NETXP.Utility;
using Cylerio.NETXP.Controls;
using Cylerio.XMark.Plugins;
using System.Windows.Forms;
using System.ComponentModel;

namespace Cylerio.XMark.Bmark
{
	/// <summary>
	/// Plugin that opens the system performance testing wizard
	/// </summary>
	public class BmarkWizard : System.ComponentModel.Component, IPlugin, IUIPlugin
	{
		/// <summary>
		/// Set only by Attach; OpenWizard passes it to the wizard and asks it for the owner window,
		/// so opening the wizard before Attach dereferences null.
		/// </summary>
		private IMainForm mainForm;
		private Cylerio.XMark.Plugins.PluginInfo		thisInfo;
		private XPLink link, grplink;
		private MenuItem			mnuitem;

		public BmarkWizard()
		{
			InitializeComponent();
		}

		private void OpenWizard()
		{
			// The using block disposes the dialog once ShowDialog returns, because WinForms does
			// not dispose forms shown modally.
			using (BmarkWizardForm wiz = new BmarkWizardForm(mainForm))
				wiz.ShowDialog(mainForm.GetFormObject());
		}

		#region IPlugin Members

		public void Attach(IMainForm mainForm)
		{
			this.mainForm = mainForm;
			// This is a static member, so it is set on the shared WizardBase type rather than on
			// this plugin.
			Cylerio.XMark.Plugins.WizardBase.MainForm = mainForm;

			// The embedded image is loaded once here and used by both links.
			Image img = Image.FromStream( Assembly.GetExecutingAssembly().GetManifestResourceStream("Cylerio.XMark.Bmark.Computer.png") );
	
			link = new XPLink();
			link.Text = "Performance Testing";
			link.Name = "bmarkWLink1";
			link.Image = img;
			link.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(link_LinkClicked);

			mnuitem = new MenuItem("System &Performance...");
			mnuitem.Shortcut = Shortcut.CtrlT;
			mnuitem.ShowShortcut = true;
			mnuitem.Click += new EventHandler(mnuitem_Click);

			grplink = new XPLink();
			grplink.Text = "Test System Performance";
			grplink.Image = img;
			grplink.Name = "bmarkWLink2";
			grplink.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(grplink_LinkClicked);
			// Detach unregisters these same field instances, so the fields must keep pointing at
			// them.
			Cylerio.XMark.Plugins.WizardBase.AttachTo(mainForm, link, grplink, mnuitem);

			// A cache failure does not abort Attach; the controls stay registered and still open
			// the wizard.
			try
			{
				Systems.GenerateTestInfoCache();
			}
			catch (Exception ex)
			{
				mainForm.HandleException(ex,ErrorLevel.Ignore);
			}
		}

		public void Detach()
		{
			Cylerio.XMark.Plugins.WizardBase.DetachFrom(mainForm, link, grplink, mnuitem);
			// The component is disposed after it is unregistered, so a detached instance is not
			// meant to be attached again.
			this.Dispose();
		}

		public object Settings
		{
			get
			{
				// The plugin keeps no settings; the getter gives null and the setter discards its
				// value.
				return null;
			}

			set
			{
				//none
			}
		}

		public void SaveSettings()
		{
		}

		public void LoadSettings()
		{
		}

		#endregion

		#region IUIPlugin Members

		public void SetPluginInfo(Cylerio.XMark.Plugins.PluginInfo info)
		{
			thisInfo = info;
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

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{ 
			base.Dispose( disposing );
		}

		public void GetPluginInfo(out PluginInfo info)
		{
			// Returns whatever SetPluginInfo last stored.
			info = thisInfo;
		}

		private void link_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			OpenWizard();
		}

		private void grplink_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			OpenWizard();
		}

		private void mnuitem_Click(object sender, EventArgs e)
		{
			OpenWizard();	
		}
	}
}
