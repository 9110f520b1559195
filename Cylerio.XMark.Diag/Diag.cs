/*
 * Diag plugs a diagnostics entry into a host main form. Attach stores the host, builds a link with
 * an embedded image and a Ctrl+D menu item, hands both to WizardBase, then loads diagnostic
 * plugins from a folder. A load exception is reported through the host instead of being thrown.
 * The link and the menu item both open a modal MainFrm wizard that is given the loaded plugin
 * manager. Detach removes the same UI elements and disposes the component, which frees the
 * plugins.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Reflection;

using Cylerio.XMark.Plugins;
using Cylerio.NETXP.Controls;
using Cylerio.NETXP.Utility;
using System.Xml.Serialization;

namespace Cylerio.XMark.Diag
{
	/// <summary>
	/// Implements the IUIPlugin interface of X-Mark Plugins.
	/// </summary>
	public class Diag : System.ComponentModel.Component, IUIPlugin
	{
		// X-Mark interface
		IMainForm mainForm;
		PluginInfo thisInfo;

		// X-Mark UI elements
		XPLink link;
		MenuItem mnuitem;

		// X-Mark plugins
		PluginManager plugins;

		/// <summary>
		/// This plugin's settings
		/// </summary>
		DiagSettings settings;

		public Diag()
		{
			// Required for Windows Forms Designer support.
			InitializeComponent();
			settings = new DiagSettings();
		}

		private void OpenWizard()
		{
			// ShowDialog blocks until the wizard closes, and the using block then disposes it.
			using (MainFrm wiz = new MainFrm())
			{
				wiz.Plugins = plugins;
				wiz.ShowDialog(mainForm.GetFormObject());
			}
		}

		#region IUIPlugin Members

		public void Attach(IMainForm mainForm)
		{
			this.mainForm = mainForm;
			// This is set on the WizardBase type itself, not on an instance.
			WizardBase.MainForm = mainForm;

			// If no resource has this exact name, GetManifestResourceStream returns null and
			// Image.FromStream throws, so Attach fails before any UI is attached.
			Image img = Image.FromStream(Assembly.GetExecutingAssembly().GetManifestResourceStream("Cylerio.XMark.Diag.Diag.png"));
			link = new XPLink();
			link.Text = "Diagnostic Testing";
			link.Name = "diagLink1";
			link.Image = img;
			link.LinkClicked += new LinkLabelLinkClickedEventHandler(link_LinkClicked);

			mnuitem = new MenuItem("System &Diagnostics...");
			mnuitem.Shortcut = Shortcut.CtrlD;
			mnuitem.ShowShortcut = true;
			mnuitem.Click += new EventHandler(mnuitem_Click);

            WizardBase.AttachTo(mainForm, link, null, mnuitem);

			//Load plugins
			plugins = new PluginManager();
			// When loading fails, the error goes to the host at Error level and Attach still
			// returns normally with its link and menu item in place.
			try
			{
				plugins.LoadPlugins("Plugins\\Client\\Diagnostic", true);
			}
			catch (Exception ex)
			{
				mainForm.HandleException(ex, ErrorLevel.Error);
			}
		}

		public void Detach()
		{
            WizardBase.DetachFrom(mainForm, link, null, mnuitem);
			// This runs the Dispose override below, which frees the loaded plugins.
			this.Dispose();
		}

		#endregion

		#region IPlugin Members

		public object Settings
		{
			get
			{
				return settings;
			}
			set
			{
				// A value that is not a DiagSettings throws InvalidCastException, while null is
				// accepted.
				settings = (DiagSettings)value;
			}
		}

		public void SaveSettings()
		{
			Utility.Serialize(settings, Application.StartupPath+"\\Data\\DiagSettings.xml", false);
		}

		public void LoadSettings()
		{
			try
			{
				// Any failure, such as a missing or malformed file, falls back to new defaults
				// with a duration of 1.
				settings = (DiagSettings)Utility.Deserialize(Application.StartupPath+"\\Data\\DiagSettings.xml", typeof(DiagSettings));
			}
			catch (Exception)
			{
				settings = new DiagSettings();
			}
		}

		public void SetPluginInfo(PluginInfo info)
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
			// plugins stays null until Attach runs, so disposing an unattached plugin skips
			// FreePlugins.
			if (disposing && plugins != null)
				plugins.FreePlugins();

			base.Dispose( disposing );
		}

		#region IPlugin Members

		public void GetPluginInfo(out PluginInfo info)
		{
			info = thisInfo;
		}

		#endregion

		private void link_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			this.OpenWizard();
		}

		private void grplink_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			this.OpenWizard();
		}

		private void mnuitem_Click(object sender, EventArgs e)
		{
			this.OpenWizard();
		}
	}
}
