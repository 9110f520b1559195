/*
 * Runs a tray-icon host with no main window that starts Service.exe on demand and exits when a
 * file named Kill appears or the session ends. Main works from the program folder, holds
 * XMHost.lock open, loads ServiceSettings from Data when present, builds the tray menu and starts
 * a one-second timer before the message loop. Each tick updates whether the child process is
 * running, writes a line to the lock file and checks for Kill. Session end goes through MsgFilter,
 * which closes and deletes the lock file and exits.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Windows.Forms;
using System.ComponentModel;
using System.Threading;
using Cylerio.NETXP.Utility;
using Cylerio.XMark.Engine;
using Cylerio.XMark.Plugins;

namespace Cylerio.XMark.Host
{
	/// <summary>
	/// Acts only on message 17, the one SessionEnding forwards; every other message passes through.
	/// </summary>
	public class MsgFilter : IMessageFilter
	{
		public bool PreFilterMessage(ref Message m)
		{
			if (m.Msg == 17)
			{
				m.Result = new IntPtr(1);
				// Errors are swallowed so Exit is still reached if the lock file is already closed
				// or cannot be deleted.
				try
				{
					Startup.lockWriter.Close();
					File.Delete("XMHost.lock");
				}
				catch(Exception) {}
				System.Windows.Forms.Application.Exit();
				return true;
			}
			return false;
		}
	}

	internal class Startup : System.ComponentModel.Component
	{
		public static System.Windows.Forms.Timer timer;
		public static StreamWriter lockWriter;
		public static TaskbarNotifier tn;
		/// <summary>
		/// killed latches once Kill is seen and is never reset.
		/// </summary>
		public static bool killed = false, processStarted = false;
		public static Process process = null;
		public static NotifyIcon ni;
		public static ContextMenu contextMenu = new ContextMenu();
		public static string XMarkPath = null;
		public static ServiceSettings settings = new ServiceSettings();

		[STAThread]
		public static void Main()
		{
			Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
			lockWriter = new StreamWriter("XMHost.lock");
			lockWriter.AutoFlush = true;
			// Clears a Kill left by an earlier run so the first tick does not stop the host.
			File.Delete("Kill");
			string settingsFile = Path.Combine("Data", "ServiceSettings.xml");
			if (File.Exists(settingsFile))
				settings = (ServiceSettings)Utility.Deserialize(settingsFile, typeof(ServiceSettings));
			tn = new TaskbarNotifier();

			contextMenu.MenuItems.Add("Start service", new EventHandler(startItem_Click));
			contextMenu.MenuItems.Add("Stop service", new EventHandler(stopItem_Click));
			ni = new NotifyIcon();
			ni.Icon = System.Drawing.SystemIcons.Application;
			ni.Text = "XMark";
			ni.ContextMenu = contextMenu;
			ni.DoubleClick += new EventHandler(ni_DoubleClick);
			ni.Visible = true;

			Application.AddMessageFilter(new MsgFilter());
			// Windows sends the session-end query to window procedures, past the message filters;
			// SystemEvents hears it and hands it to the filter.
			Microsoft.Win32.SystemEvents.SessionEnding += new Microsoft.Win32.SessionEndingEventHandler(SystemEvents_SessionEnding);
			timer = new System.Windows.Forms.Timer();
			timer.Interval = 1000;
			timer.Tick += new EventHandler(timer_Tick);
			timer.Start();
			Application.Run();

			// Runs after Exit ends Run, repeating MsgFilter's cleanup.
			lockWriter.Close();
			File.Delete("XMHost.lock");
		}

		private static void timer_Tick(object sender, EventArgs e)
		{
			if(process != null)
			{
				// Clearing process once the child exits lets the menu or a double-click start it
				// again.
				processStarted = !process.HasExited;
				if(!processStarted)
					process = null;
			}

			if(!killed)
			{
				if(File.Exists("Kill"))
					killed = true;
				lockWriter.WriteLine("XMHOST");
			}

			if(killed)
			{
				timer.Stop();
				
				if (settings.ShowNotifications)
				    tn.Show("XMark", "The XMark service has stopped.", 250, 1500, 250);
				
				ni.Visible = false;
				ni.Dispose();

				// Pumps messages for 250 × 15 ms = 3.75 s so the popup can show before Exit.
				if (settings.ShowNotifications)
				    for(int i = 0; i < 250; i++)
				    {
					    Thread.Sleep(15);
					    Application.DoEvents();
				    }

				File.Delete("Kill");
				Application.Exit();
			}
		}

		private static void SystemEvents_SessionEnding(object sender, Microsoft.Win32.SessionEndingEventArgs e)
		{
			// Uses no window handle so session end reuses the filter's cleanup.
			Message m = Message.Create(IntPtr.Zero, 17, IntPtr.Zero, IntPtr.Zero);
			new MsgFilter().PreFilterMessage(ref m);
		}

		private static void startItem_Click(object sender, System.EventArgs e)
		{
			if(processStarted)
				return;
			
			process = Process.Start("Service.exe");
			// A child that exits at once leaves processStarted false, so another start is allowed.
			processStarted = !process.HasExited;
		}

		private static void stopItem_Click(object sender, System.EventArgs e)
		{
			// Only creates the file; the next tick notices it and shuts the host down.
			File.CreateText("Kill").Close();
		}

		private static void ni_DoubleClick(object sender, EventArgs e)
		{
			if(processStarted)
				return;
			
			process = Process.Start("Service.exe");
			processStarted = !process.HasExited;
		}
	}
}
