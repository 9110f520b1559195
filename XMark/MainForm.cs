using System;
using System.Drawing;
using System.Windows.Forms;

using Cylerio.NETXP.Controls;
using Cylerio.NETXP.Utility;
using Cylerio.XMark.Plugins;

namespace Cylerio.XMark
{
	/// <summary>
	/// X-Mark's main window, laid out as WizardBase expects: the first menu takes the plug-ins'
	/// menu items, the Home tab's task pane its first group their links and the wizards box their
	/// group links; the second tab holds the web browser.
	/// </summary>
	public class MainForm : Form, IMainForm
	{
		private System.Windows.Forms.MainMenu mainMenu1;
		private System.Windows.Forms.MenuItem mnuFile;
		private System.Windows.Forms.MenuItem mnuExit;
		private System.Windows.Forms.TabControl tabControl1;
		private System.Windows.Forms.TabPage tabHome;
		private System.Windows.Forms.TabPage tabBrowser;
		private Cylerio.NETXP.Controls.XPTaskPane xpTaskPane1;
		private Cylerio.NETXP.Controls.XPTaskPaneGroup xpTaskPaneGroup1;
		private System.Windows.Forms.GroupBox grpWizards;
		private AxSHDocVw.AxWebBrowser axWebBrowser1;

		/// <summary>
		/// The UI plug-ins of Plugins\Client.
		/// </summary>
		PluginManager plugins = new PluginManager();
		Settings settings;

		/// <summary>
		/// Loads the settings from Data\Settings.xml; defaults when the file is missing or unreadable.
		/// </summary>
		public MainForm()
		{
			InitializeComponent();
			try
			{
				settings = (Settings)Utility.Deserialize(Application.StartupPath + "\\Data\\Settings.xml", typeof(Settings));
			}
			catch (Exception)
			{
				settings = new Settings();
			}
			WebUtility.InitializeProxySettings(settings);
		}

		/// <summary>
		/// Starts X-Mark: each UI plug-in of Plugins\Client loads its settings and attaches itself;
		/// a plug-in that fails to load is reported and the others still come.
		/// </summary>
		[STAThread]
		public static void Main()
		{
			MainForm form = new MainForm();
			try
			{
				form.plugins.LoadPlugins("Plugins\\Client", true);
			}
			catch (Exception ex)
			{
				form.HandleException(ex, ErrorLevel.Error);
			}
			foreach (object plugin in form.plugins.Plugins)
			{
				if (plugin is IUIPlugin)
				{
					((IUIPlugin)plugin).LoadSettings();
					((IUIPlugin)plugin).Attach(form);
				}
			}
			Application.Run(form);
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			this.mainMenu1 = new System.Windows.Forms.MainMenu();
			this.mnuFile = new System.Windows.Forms.MenuItem();
			this.mnuExit = new System.Windows.Forms.MenuItem();
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.tabHome = new System.Windows.Forms.TabPage();
			this.tabBrowser = new System.Windows.Forms.TabPage();
			this.xpTaskPane1 = new Cylerio.NETXP.Controls.XPTaskPane();
			this.xpTaskPaneGroup1 = new Cylerio.NETXP.Controls.XPTaskPaneGroup();
			this.grpWizards = new System.Windows.Forms.GroupBox();
			this.axWebBrowser1 = new AxSHDocVw.AxWebBrowser();
			this.tabControl1.SuspendLayout();
			this.SuspendLayout();
			// 
			// mainMenu1
			// 
			this.mainMenu1.MenuItems.Add(this.mnuFile);
			// 
			// mnuFile: the plug-ins put their items above the separator
			// 
			this.mnuFile.Text = "&File";
			this.mnuFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] { new System.Windows.Forms.MenuItem("-"), this.mnuExit });
			// 
			// mnuExit
			// 
			this.mnuExit.Text = "E&xit";
			this.mnuExit.Click += new System.EventHandler(this.mnuExit_Click);
			// 
			// xpTaskPaneGroup1: the plug-ins' links, one row each below the header
			// 
			this.xpTaskPaneGroup1.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
			this.xpTaskPaneGroup1.Location = new System.Drawing.Point(12, 12);
			this.xpTaskPaneGroup1.Size = new System.Drawing.Size(176, 56);
			this.xpTaskPaneGroup1.SpecialTasks = true;
			this.xpTaskPaneGroup1.TitleText = "System Tasks";
			// 
			// xpTaskPane1
			// 
			this.xpTaskPane1.Controls.Add(this.xpTaskPaneGroup1);
			this.xpTaskPane1.Dock = System.Windows.Forms.DockStyle.Left;
			this.xpTaskPane1.Width = 200;
			// 
			// grpWizards: the plug-ins' group links
			// 
			this.grpWizards.Location = new System.Drawing.Point(216, 12);
			this.grpWizards.Size = new System.Drawing.Size(360, 104);
			this.grpWizards.Text = "Wizards";
			// 
			// tabHome
			// 
			this.tabHome.Controls.Add(this.grpWizards);
			this.tabHome.Controls.Add(this.xpTaskPane1);
			this.tabHome.Text = "Home";
			// 
			// axWebBrowser1
			// 
			this.axWebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill;
			// 
			// tabBrowser
			// 
			this.tabBrowser.Controls.Add(this.axWebBrowser1);
			this.tabBrowser.Text = "Browser";
			// 
			// tabControl1
			// 
			this.tabControl1.Controls.Add(this.tabHome);
			this.tabControl1.Controls.Add(this.tabBrowser);
			this.tabControl1.Dock = System.Windows.Forms.DockStyle.Fill;
			// 
			// MainForm
			// 
			this.ClientSize = new System.Drawing.Size(600, 420);
			this.Controls.Add(this.tabControl1);
			this.Menu = this.mainMenu1;
			this.Name = "MainForm";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "X-Mark";
			this.Closed += new System.EventHandler(this.MainForm_Closed);
			this.tabControl1.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion

		/// <summary>
		/// Each UI plug-in detaches itself and saves its settings.
		/// </summary>
		private void MainForm_Closed(object sender, System.EventArgs e)
		{
			foreach (object plugin in plugins.Plugins)
			{
				if (plugin is IUIPlugin)
				{
					((IUIPlugin)plugin).Detach();
					((IUIPlugin)plugin).SaveSettings();
				}
			}
		}

		private void mnuExit_Click(object sender, System.EventArgs e)
		{
			Close();
		}

		#region IMainForm Members

		public Form GetFormObject()
		{
			return this;
		}

		/// <summary>
		/// Shows the message: Notify and Normal as information, Warning as a warning, Error and
		/// Fatal as an error; Ignore shows nothing.
		/// </summary>
		public void HandleException(Exception e, ErrorLevel level)
		{
			switch (level)
			{
				case ErrorLevel.Ignore:
					return;
				case ErrorLevel.Notify:
				case ErrorLevel.Normal:
					Msg.Notify(this, Text, e.Message);
					return;
				case ErrorLevel.Warning:
					MessageBox.Show(this, e.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
					return;
				default:
					MessageBox.Show(this, e.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
					return;
			}
		}

		public TabControl GetTabControl()
		{
			return tabControl1;
		}

		/// <summary>
		/// The task pane of the page; null when it has none.
		/// </summary>
		public Control GetTaskPane(TabPage page)
		{
			foreach (Control control in page.Controls)
			{
				if (control is XPTaskPane)
				{
					return control;
				}
			}
			return null;
		}

		/// <summary>
		/// The task pane's group at index; null past the last.
		/// </summary>
		public Control GetTaskPaneGroup(Control taskPane, int index)
		{
			return index < taskPane.Controls.Count ? taskPane.Controls[index] : null;
		}

		public MainMenu GetMainMenu()
		{
			return mainMenu1;
		}

		public GroupBox GetWizards()
		{
			return grpWizards;
		}

		/// <summary>
		/// Rescales the window and its controls by the ratio of font to baseFont; nothing to do
		/// when the sizes match.
		/// </summary>
		public void Scale(Font font, Font baseFont)
		{
			float factor = font.SizeInPoints / baseFont.SizeInPoints;
			if (factor != 1f)
			{
				Scale(new SizeF(factor, factor));
			}
		}

		public Settings GetXMarkSettings()
		{
			return settings;
		}

		/// <summary>
		/// X-Mark holds no licence: no limit and an empty key.
		/// </summary>
		public void GetLicenseDetails(out int limit, out string key)
		{
			limit = 0;
			key = "";
		}

		public object GetWebBrowserControl()
		{
			return axWebBrowser1;
		}

		#endregion
	}
}
