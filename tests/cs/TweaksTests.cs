/*
 * Exercises the registry tweaks against a registry kept in a throwaway folder. Each test seeds
 * keys with Fresh, loads a tweak, checks the Config values it read, edits them, and writes them
 * back through Apply. It then reads the raw values back with Get or reloads the tweak. SetBest
 * tests check the values each TuneUpBias chooses. Grid stands in for the property grid, so the
 * list and flags editors can be driven by a Show callback instead of a user. The static
 * constructor must redirect the registry before any test touches it.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Xml;
using Cylerio.NETXP.Components;
using Cylerio.NETXP.Utility;
using Cylerio.XMark.Plugins;
using Cylerio.XMark.Tweaks;
using Microsoft.Win32;
using Xunit;

namespace CSTests
{
	/// <summary>
	/// All tests share one process-wide registry store, so each test rebuilds every key it reads
	/// with Fresh instead of relying on what another test left behind.
	/// </summary>
	public class TweaksTests
	{
		const string Policies = @"Software\Microsoft\Windows\CurrentVersion\Policies\Explorer";
		const string Memory = @"System\CurrentControlSet\Control\Session Manager\Memory Management";
		const string Tcpip = @"System\CurrentControlSet\Services\Tcpip\Parameters";
		const string Run = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Run";
		const string Desktop = @"Control Panel\Desktop";
		const string Cabinet = @"Software\Microsoft\Windows\CurrentVersion\Explorer\CabinetState";
		/// <summary>
		/// {1} is a literal identity folder name: the Productivity test stores the same string as
		/// Default User ID under Identities.
		/// </summary>
		const string Outlook = @"Identities\{1}\Software\Microsoft\Outlook Express\5.0";
		/// <summary>
		/// The order matters: AutoRunBiasesSetTheDriveTypeMask pairs index 0, 1 and 2 with the
		/// masks 0x95, 0xFF and 0x80.
		/// </summary>
		static readonly TuneUpBias[] Biases = {TuneUpBias.Quality, TuneUpBias.Speed, TuneUpBias.Both};

		/// <summary>
		/// Mono takes HOME when it starts and keeps the store paths of HOME and MONO_REGISTRY_PATH
		/// from the first registry use on: both stores are moved to a temporary folder here.
		/// </summary>
		static TweaksTests()
		{
			// A random folder name gives each run empty stores, so values from an earlier run
			// cannot leak into Load.
			string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", dir);
			// KeyHandler and its static fields are private to Mono's registry, so they are reached
			// by reflection.
			Type handler = typeof(Registry).Assembly.GetType("Microsoft.Win32.KeyHandler");
			BindingFlags s = BindingFlags.NonPublic | BindingFlags.Static;
			// The user store goes under .mono/registry inside the folder, the layout Mono uses
			// under HOME. The machine store is the folder itself. Both handler caches are then
			// cleared, so keys opened before the switch are not reused.
			handler.GetField("user_store", s).SetValue(null, Path.Combine(dir, ".mono/registry"));
			handler.GetField("machine_store", s).SetValue(null, dir);
			((Hashtable)handler.GetField("key_to_handler", s).GetValue(null)).Clear();
			((Hashtable)handler.GetField("dir_to_handler", s).GetValue(null)).Clear();
		}

		/// <summary>
		/// values holds alternating name and value pairs; an odd count throws at values[i + 1], and
		/// each name must be a string. The value's type picks the registry kind: an int is written
		/// as a DWORD, a string as text, and a byte array as binary. With no pairs, the key is left
		/// empty.
		/// </summary>
		static void Fresh(RegistryKey root, string path, params object[] values)
		{
			// Passing false lets the delete succeed when the key does not exist yet.
			root.DeleteSubKeyTree(path, false);
			using (RegistryKey k = root.CreateSubKey(path))
				for (int i = 0; i < values.Length; i += 2)
					k.SetValue((string)values[i], values[i + 1]);
		}

		/// <summary>
		/// Returns null when the value is missing. A missing key makes OpenSubKey return null, and
		/// GetValue then throws, so callers only read keys they created.
		/// </summary>
		static object Get(RegistryKey root, string path, string name)
		{
			using (RegistryKey k = root.OpenSubKey(path))
				return k.GetValue(name);
		}

		/// <summary>
		/// The screen's Apply: the edited Config goes out as XML, the tweak loads the registry (the
		/// backup), takes the XML back over its defaults and applies it.
		/// </summary>
		static void Apply(ITuneUp tune)
		{
			// Serialization must come first: Load replaces Configuration with the registry values
			// and would drop the edits.
			string xml;
			tune.SerializeConfig(out xml);
			tune.Load();
			// The XML holds only values that differ from the defaults. Resetting here makes the
			// values it omits come back as defaults rather than as the values Load just read.
			tune.SetDefaults();
			tune.DeserializeConfig(xml);
			tune.Apply();
		}

		/// <summary>
		/// The property grid's side of an edit: the edited property's context, and the editor
		/// service that hands the drop-down or the shown dialog to the test.
		/// </summary>
		internal class Grid : ITypeDescriptorContext, IWindowsFormsEditorService
		{
			/// <summary>
			/// Receives the drop-down control or the shown dialog. It must be set before an edit,
			/// or the call below throws.
			/// </summary>
			public Action<Control> Show;
			/// <summary>
			/// The grid is its own instance, so editors that query the context get this object.
			/// </summary>
			public object Instance { get { return this; } }
			public IContainer Container { get { return null; } }
			public PropertyDescriptor PropertyDescriptor { get { return null; } }
			public bool OnComponentChanging() { return true; }
			public void OnComponentChanged() { }
			/// <summary>
			/// Only the editor service is offered; editors asking for anything else get null.
			/// </summary>
			public object GetService(Type t) { return t == typeof(IWindowsFormsEditorService) ? this : null; }
			/// <summary>
			/// Runs the test's callback synchronously, so the editor reads the checked state only
			/// after the callback has made its changes.
			/// </summary>
			public void DropDownControl(Control control) { Show(control); }
			public void CloseDropDown() { }

			public DialogResult ShowDialog(Form dialog)
			{
				// Hooking Shown runs the callback inside the modal loop, while the form's controls
				// are live.
				dialog.Shown += delegate
				{
					Show(dialog);
					// If the callback closed nothing, Abort ends the modal loop; otherwise
					// ShowDialog would block the test forever.
					if (dialog.DialogResult == DialogResult.None)
						dialog.DialogResult = DialogResult.Abort;
				};
				return dialog.ShowDialog();
			}
		}

		[Fact]
		public void ActiveDesktopAppliesItsPoliciesAndDeletesTheDefaults()
		{
			// The value 2 is set on purpose: it is not 1, so it reads as false.
			Fresh(Registry.CurrentUser, Policies, "ClassicShell", 1, "NoViewContextMenu", 2);
			ActiveDesktop tune = new ActiveDesktop();
			tune.Load();
			ActiveDesktop.Config c = (ActiveDesktop.Config)tune.Configuration;
			// Only 1 reads as true.
			Assert.True(c.ClassicShell);
			Assert.False(c.NoViewContextMenu);
			c.ClassicShell = false;
			c.NoActiveDesktop = true;
			Apply(tune);
			// False values are deleted rather than written as 0. That includes NoViewContextMenu,
			// which held 2 and so was read as false.
			Assert.Null(Get(Registry.CurrentUser, Policies, "ClassicShell"));
			Assert.Null(Get(Registry.CurrentUser, Policies, "NoViewContextMenu"));
			Assert.Equal(1, Get(Registry.CurrentUser, Policies, "NoActiveDesktop"));
			// A new instance proves the values come from the registry and not from state kept in
			// the old object.
			tune = new ActiveDesktop();
			tune.Load();
			c = (ActiveDesktop.Config)tune.Configuration;
			Assert.True(c.NoActiveDesktop);
			Assert.False(c.ClassicShell);
			// A fresh machine lacks the key: Load keeps the defaults and Apply creates it.
			Registry.CurrentUser.DeleteSubKeyTree(Policies);
			tune.Load();
			c = (ActiveDesktop.Config)tune.Configuration;
			Assert.False(c.NoActiveDesktop);
			c.ClassicShell = true;
			tune.Apply();
			Assert.Equal(1, Get(Registry.CurrentUser, Policies, "ClassicShell"));
		}

		[Fact]
		public void AutoRunKeepsTheLettersAsADWordAndTheDriveTypesInTheFirstOfFourBytes()
		{
			// 9 is binary 1001, bits 0 and 3, which are the letters A and D. Only the first byte
			// of the binary mask carries the drive types; 0x20 is CDROM.
			Fresh(Registry.CurrentUser, Policies, "NoDriveAutoRun", 9, "NoDriveTypeAutoRun", new byte[] {0x20, 0, 0, 0});
			AutoRun tune = new AutoRun();
			tune.Load();
			AutoRun.Config c = (AutoRun.Config)tune.Configuration;
			Assert.Equal(NoDriveAutoRun.A | NoDriveAutoRun.D, c.DisableAutoRunForDrives);
			Assert.Equal(NoDriveTypeAutoRun.CDROM, c.DisableAutoRunForDriveTypes);
			c.DisableAutoRunForDrives = NoDriveAutoRun.Z;
			c.DisableAutoRunForDriveTypes = NoDriveTypeAutoRun.Removable | NoDriveTypeAutoRun.CDROM;
			Apply(tune);
			// Z is the 26th letter, so its bit is 25.
			Assert.Equal(1 << 25, Get(Registry.CurrentUser, Policies, "NoDriveAutoRun"));
			// Removable plus CDROM is 0x04 | 0x20 = 0x24, stored in the first of four bytes.
			Assert.Equal(new byte[] {0x24, 0, 0, 0}, Get(Registry.CurrentUser, Policies, "NoDriveTypeAutoRun"));
			tune.Load();
			c = (AutoRun.Config)tune.Configuration;
			Assert.Equal(NoDriveAutoRun.Z, c.DisableAutoRunForDrives);
			Assert.Equal(NoDriveTypeAutoRun.Removable | NoDriveTypeAutoRun.CDROM, c.DisableAutoRunForDriveTypes);
			// The defaults (no letter, the mask 0x95) are deleted.
			tune.SetDefaults();
			Assert.Equal(0x95, (int)((AutoRun.Config)tune.Configuration).DisableAutoRunForDriveTypes);
			tune.Apply();
			// Both values equal their defaults, so both are removed, leaving the key with no
			// values.
			Assert.Empty(Registry.CurrentUser.OpenSubKey(Policies).GetValueNames());
			// A DWORD mask, as NT keeps it, is not read on this platform: the default stays.
			Fresh(Registry.CurrentUser, Policies, "NoDriveTypeAutoRun", 0x24);
			tune.Load();
			Assert.Equal(0x95, (int)((AutoRun.Config)tune.Configuration).DisableAutoRunForDriveTypes);
			// A fresh machine lacks the key: Load keeps the defaults and Apply creates it.
			Registry.CurrentUser.DeleteSubKeyTree(Policies);
			tune.Load();
			c = (AutoRun.Config)tune.Configuration;
			Assert.Equal(NoDriveAutoRun.None, c.DisableAutoRunForDrives);
			c.DisableAutoRunForDrives = NoDriveAutoRun.C;
			tune.Apply();
			// C is bit 2, so the DWORD is 4.
			Assert.Equal(4, Get(Registry.CurrentUser, Policies, "NoDriveAutoRun"));
		}

		[Fact]
		public void AutoRunBiasesSetTheDriveTypeMask()
		{
			// Setting a drive letter first shows that every bias also clears the letters back to
			// None.
			AutoRun tune = new AutoRun();
			((AutoRun.Config)tune.Configuration).DisableAutoRunForDrives = NoDriveAutoRun.C;
			int[] masks = {0x95, 0xFF, 0x80};
			for (int i = 0; i < 3; i++)
			{
				tune.SetBest(Biases[i]);
				AutoRun.Config c = (AutoRun.Config)tune.Configuration;
				Assert.Equal(masks[i], (int)c.DisableAutoRunForDriveTypes);
				Assert.Equal(NoDriveAutoRun.None, c.DisableAutoRunForDrives);
			}
		}

		[Fact]
		public void MemoryManagementWritesTheNTValues()
		{
			// The values are DWORDs; Load turns 1 into true and reads the limit as an int.
			Fresh(Registry.LocalMachine, Memory, "ClearPageFileAtShutdown", 1, "IoPageLockLimit", 4096);
			MemoryMgmt tune = new MemoryMgmt();
			tune.Load();
			MemoryMgmt.Config c = (MemoryMgmt.Config)tune.Configuration;
			Assert.True(c.ClearPageFileAtShutdown);
			Assert.Equal(4096, c.IoPageLockLimit);
			c.IoPageLockLimit = 0;
			c.LargeSystemCache = true;
			c.SecondLevelDataCache = 512;
			Apply(tune);
			// An IoPageLockLimit of 0 is deleted instead of being written.
			Assert.Null(Get(Registry.LocalMachine, Memory, "IoPageLockLimit"));
			Assert.Equal(1, Get(Registry.LocalMachine, Memory, "ClearPageFileAtShutdown"));
			Assert.Equal(1, Get(Registry.LocalMachine, Memory, "LargeSystemCache"));
			Assert.Equal(512, Get(Registry.LocalMachine, Memory, "SecondLevelDataCache"));
			tune.Load();
			c = (MemoryMgmt.Config)tune.Configuration;
			Assert.True(c.LargeSystemCache);
			Assert.Equal(512, c.SecondLevelDataCache);
			// The deleted value reads back as 0.
			Assert.Equal(0, c.IoPageLockLimit);
		}

		[Fact]
		public void NetworkWritesDWordsAndTheMTUAsText()
		{
			// The 20 for TcpMaxDupAcks is above the limit of 10 on purpose.
			Fresh(Registry.LocalMachine, Tcpip, "TcpWindowSize", 65535, "Tcp1323Opts", 3, "TcpMaxDupAcks", 20, "EnablePMTUDiscovery", 0);
			Fresh(Registry.LocalMachine, Tcpip + @"\Interfaces", "MTU", "1500");
			Network tune = new Network();
			tune.Load();
			Network.Config c = (Network.Config)tune.Configuration;
			Assert.Equal(65535, c.ReceiveWindowSize);
			// 3 sets bits 0 and 1, which together read as WindowScaling and Timestamps.
			Assert.Equal(Tcp1323.WindowScaling | Tcp1323.Timestamps, c.Tcp1323Opts);
			Assert.False(c.PathMTUDiscovery);
			Assert.Equal(1500, c.MaximumTransmissionUnit);
			// Above 10 duplicate acks the setter refuses the value: it stays at its default.
			Assert.Equal(0, c.MaxDuplicateAcks);
			c.PathMTUDiscovery = true;
			c.Tcp1323Opts = Tcp1323.WindowScaling;
			c.SelectiveAcks = true;
			c.MaximumTransmissionUnit = 576;
			Apply(tune);
			Assert.Equal(65535, Get(Registry.LocalMachine, Tcpip, "TcpWindowSize"));
			// WindowScaling alone is 1.
			Assert.Equal(1, Get(Registry.LocalMachine, Tcpip, "Tcp1323Opts"));
			Assert.Equal(1, Get(Registry.LocalMachine, Tcpip, "SackOpts"));
			// True equals the default, so EnablePMTUDiscovery is removed rather than written as 1.
			Assert.Null(Get(Registry.LocalMachine, Tcpip, "EnablePMTUDiscovery"));
			// MaxDuplicateAcks stayed at 0, so the stored 20 is deleted.
			Assert.Null(Get(Registry.LocalMachine, Tcpip, "TcpMaxDupAcks"));
			// The MTU lives under the Interfaces subkey as text, not as a DWORD.
			Assert.Equal("576", Get(Registry.LocalMachine, Tcpip + @"\Interfaces", "MTU"));
			// PathMTUDiscovery is on by default: off is written as 0.
			tune.Load();
			c = (Network.Config)tune.Configuration;
			Assert.Equal(576, c.MaximumTransmissionUnit);
			c.PathMTUDiscovery = false;
			c.MaximumTransmissionUnit = 0;
			tune.Apply();
			Assert.Equal(0, Get(Registry.LocalMachine, Tcpip, "EnablePMTUDiscovery"));
			// An MTU of 0 deletes the value.
			Assert.Null(Get(Registry.LocalMachine, Tcpip + @"\Interfaces", "MTU"));
			// A negative MTU throws, unlike the duplicate-ack limit.
			Assert.Throws<ArgumentOutOfRangeException>(delegate { c.MaximumTransmissionUnit = -1; });
		}

		[Fact]
		public void OnlyQualityResetsNetworkWhileActiveDesktopResetsForEveryBias()
		{
			Network network = new Network();
			Network.Config c = (Network.Config)network.Configuration;
			c.MaximumTransmissionUnit = 1500;
			// Speed keeps the same Config object, including its MTU of 1500; only Quality resets
			// it.
			network.SetBest(TuneUpBias.Speed);
			Assert.Same(c, network.Configuration);
			network.SetBest(TuneUpBias.Quality);
			Assert.Equal(0, ((Network.Config)network.Configuration).MaximumTransmissionUnit);
			ActiveDesktop desktop = new ActiveDesktop();
			foreach (TuneUpBias bias in Biases)
			{
				((ActiveDesktop.Config)desktop.Configuration).NoActiveDesktop = true;
				desktop.SetBest(bias);
				Assert.False(((ActiveDesktop.Config)desktop.Configuration).NoActiveDesktop);
			}
		}

		[Fact]
		public void ProductivityAppliesTheShellSettingsAndTheFolderCommand()
		{
			// Control Panel values are strings, so the delay and flags are seeded as text.
			Fresh(Registry.CurrentUser, Desktop, "MenuShowDelay", "400", "AutoEndTasks", "1");
			Fresh(Registry.CurrentUser, Desktop + @"\WindowMetrics", "MinAnimate", "0");
			Fresh(Registry.CurrentUser, Cabinet, "Use Search Asst", "NO");
			// This tells the tweak which identity folder holds the Outlook Express key.
			Fresh(Registry.CurrentUser, "Identities", "Default User ID", "{1}");
			Fresh(Registry.CurrentUser, Outlook, "NoSplash", "1");
			// Removing the shell verb makes CommandPromptForFolders start out false.
			Registry.ClassesRoot.DeleteSubKeyTree(@"Directory\Shell\Command Prompt", false);
			Productivity tune = new Productivity();
			tune.Load();
			Productivity.Config c = (Productivity.Config)tune.Configuration;
			Assert.Equal(400, c.PopupMenuShowDelay);
			Assert.True(c.AutomaticallyCloseFrozenApplications);
			Assert.False(c.MinimizeAnimations);
			// The stored "NO" reads as false, and Apply writes it back as lower-case "no".
			Assert.False(c.UseXPFriendlySearch);
			Assert.False(c.ShowOutlookExpressSplashScreen);
			Assert.False(c.CommandPromptForFolders);
			c.PopupMenuShowDelay = 0;
			c.AutomaticallyCloseFrozenApplications = false;
			c.ShowOutlookExpressSplashScreen = true;
			c.CommandPromptForFolders = true;
			Apply(tune);
			Assert.Equal("0", Get(Registry.CurrentUser, Desktop, "MenuShowDelay"));
			// Closing frozen applications is off, so AutoEndTasks is deleted. Showing the splash
			// screen deletes NoSplash.
			Assert.Null(Get(Registry.CurrentUser, Desktop, "AutoEndTasks"));
			Assert.Null(Get(Registry.CurrentUser, Outlook, "NoSplash"));
			Assert.Equal("0", Get(Registry.CurrentUser, Desktop + @"\WindowMetrics", "MinAnimate"));
			Assert.Equal("no", Get(Registry.CurrentUser, Cabinet, "Use Search Asst"));
			// The command is the default value, with an empty name, of the Command subkey. %1 is
			// quoted, so folder paths with spaces still work.
			Assert.Equal("cmd.exe /k cd \"%1\"", Get(Registry.ClassesRoot, @"Directory\Shell\Command Prompt\Command", ""));
			tune.Load();
			c = (Productivity.Config)tune.Configuration;
			Assert.Equal(0, c.PopupMenuShowDelay);
			Assert.True(c.CommandPromptForFolders);
			Assert.True(c.ShowOutlookExpressSplashScreen);
			Assert.False(c.AutomaticallyCloseFrozenApplications);
			// The menu delay is written at its default too; the folder command goes.
			c.PopupMenuShowDelay = 400;
			c.CommandPromptForFolders = false;
			tune.Apply();
			Assert.Equal("400", Get(Registry.CurrentUser, Desktop, "MenuShowDelay"));
			Assert.Null(Registry.ClassesRoot.OpenSubKey(@"Directory\Shell\Command Prompt"));
		}

		[Fact]
		public void ProductivityBiasesSetTheirValues()
		{
			Productivity tune = new Productivity();
			((Productivity.Config)tune.Configuration).AutomaticallyCloseFrozenApplications = true;
			tune.SetBest(TuneUpBias.Both);
			Productivity.Config c = (Productivity.Config)tune.Configuration;
			// Both uses a delay of 150, between Speed's 0 and Quality's 400.
			Assert.Equal(150, c.PopupMenuShowDelay);
			Assert.True(c.CommandPromptForFolders);
			Assert.False(c.MinimizeAnimations);
			Assert.False(c.AutomaticallyCloseFrozenApplications);
			Assert.True(c.UseXPFriendlySearch);
			tune.SetBest(TuneUpBias.Speed);
			c = (Productivity.Config)tune.Configuration;
			Assert.Equal(0, c.PopupMenuShowDelay);
			Assert.True(c.AutomaticallyCloseFrozenApplications && c.CommandPromptForFolders);
			Assert.False(c.MinimizeAnimations || c.ShowOutlookExpressSplashScreen || c.UseXPFriendlySearch);
			tune.SetBest(TuneUpBias.Quality);
			c = (Productivity.Config)tune.Configuration;
			Assert.Equal(400, c.PopupMenuShowDelay);
			Assert.True(c.MinimizeAnimations && c.ShowOutlookExpressSplashScreen && c.UseXPFriendlySearch);
			Assert.False(c.AutomaticallyCloseFrozenApplications || c.CommandPromptForFolders);
		}

		[Fact]
		public void SerializedConfigCarriesOnlyTheChangedValues()
		{
			// Entries come in triples of tweak, property name and value, and each value differs
			// from that tweak's default. The values must have the property's exact type:
			// Assert.Equal compares the boxed values, so an int would not equal an enum.
			object[] cases = {
				new ActiveDesktop(), "NoActiveDesktop", true,
				new AutoRun(), "DisableAutoRunForDriveTypes", NoDriveTypeAutoRun.CDROM,
				new MemoryMgmt(), "IoPageLockLimit", 512,
				new Network(), "Tcp1323Opts", Tcp1323.WindowScaling | Tcp1323.Timestamps,
				new Productivity(), "PopupMenuShowDelay", 0};
			for (int i = 0; i < cases.Length; i += 3)
			{
				ITuneUp tune = (ITuneUp)cases[i];
				PropertyInfo prop = tune.Configuration.GetType().GetProperty((string)cases[i + 1]);
				prop.SetValue(tune.Configuration, cases[i + 2], null);
				string xml;
				tune.SerializeConfig(out xml);
				XmlDocument doc = new XmlDocument();
				doc.LoadXml(xml);
				// One child element shows that every unchanged property is left out.
				Assert.Equal(1, doc.DocumentElement.ChildNodes.Count);
				Assert.Equal(prop.Name, doc.DocumentElement.FirstChild.Name);
				// The copy is a fresh instance of the same type, so it can only get the value from
				// the XML.
				ITuneUp copy = (ITuneUp)Activator.CreateInstance(tune.GetType());
				copy.SetDefaults();
				copy.DeserializeConfig(xml);
				Assert.Equal(cases[i + 2], prop.GetValue(copy.Configuration, null));
			}
		}

		[Fact]
		public void StartupListsTheRunKeysAndMovesADisabledProgram()
		{
			// System programs live under LocalMachine and User programs under CurrentUser. The
			// _Disabled twin of Run holds programs that are switched off.
			Fresh(Registry.LocalMachine, Run, "ctfmon", "ctfmon.exe");
			Fresh(Registry.LocalMachine, Run + "_Disabled");
			Fresh(Registry.CurrentUser, Run);
			Fresh(Registry.CurrentUser, Run + "_Disabled", "Tool", "tool.exe");
			Startup tune = new Startup();
			tune.Load();
			Startup.StartupProgramCollection list = ((Startup.Config)tune.Configuration).StartupPrograms;
			// Programs are joined with " · ", each shown as name, key, path and state.
			Assert.Equal("ctfmon, System, ctfmon.exe, Enabled · Tool, User, tool.exe, Disabled", list.ToString());
			list[0].Enabled = false;
			// The list goes out whole; of each program only what differs from a new one, and no timeout.
			string xml;
			tune.SerializeConfig(out xml);
			// A new program has the System key, as the dialog's new item shows. So only Tool, a
			// User program, writes a <Key> element, giving one.
			Assert.Equal(1, xml.Split(new[] {"<Key>"}, StringSplitOptions.None).Length - 1);
			Assert.DoesNotContain("WaitToKillServiceTimeout", xml);
			Apply(tune);
			// Disabling moves ctfmon from Run into Run_Disabled under the same key.
			Assert.Empty(Registry.LocalMachine.OpenSubKey(Run).GetValueNames());
			Assert.Equal("ctfmon.exe", Get(Registry.LocalMachine, Run + "_Disabled", "ctfmon"));
			Assert.Equal("tool.exe", Get(Registry.CurrentUser, Run + "_Disabled", "Tool"));
			tune.Load();
			Assert.Equal("ctfmon, System, ctfmon.exe, Disabled · Tool, User, tool.exe, Disabled",
				((Startup.Config)tune.Configuration).StartupPrograms.ToString());
		}

		[Fact]
		public void StartupBiasesSetTheTimeoutAndSpeedDisablesTheKnownPrograms()
		{
			Startup tune = new Startup();
			Startup.Config c = (Startup.Config)tune.Configuration;
			// The last two names are partial forms of known names. They stay enabled under Speed,
			// while the full names, in any of the cases shown, are disabled.
			foreach (string name in new[] {"Tweak UI", "CreateCD50", "RealPlayer", "QuickTime Task", "MSCONFIG", "CTFMON.EXE", "Tweak", "My Real"})
			{
				Startup.StartupProgram program = new Startup.StartupProgram();
				program.Name = name;
				c.StartupPrograms.Add(program);
			}
			tune.SetBest(TuneUpBias.Both);
			// Both sets 10000 ms, Speed 5000 and Quality 20000.
			Assert.Equal(10000, c.WaitToKillServiceTimeout);
			tune.SetBest(TuneUpBias.Speed);
			Assert.Equal(5000, c.WaitToKillServiceTimeout);
			string enabled = "";
			foreach (Startup.StartupProgram program in c.StartupPrograms)
				enabled += program.Enabled ? program.Name + ";" : "";
			Assert.Equal("Tweak;My Real;", enabled);
			// Quality restores the timeout and enables every program again, keeping the list.
			tune.SetBest(TuneUpBias.Quality);
			Assert.Same(c, tune.Configuration);
			Assert.Equal(20000, c.WaitToKillServiceTimeout);
			foreach (Startup.StartupProgram program in c.StartupPrograms)
				Assert.True(program.Enabled);
		}

		[Fact]
		public void StartupDialogAddsRemovesAndEditsACopyOfTheList()
		{
			Startup.StartupProgramCollection list = new Startup.StartupProgramCollection();
			foreach (string name in new[] {"One", "Two"})
			{
				Startup.StartupProgram program = new Startup.StartupProgram();
				program.Name = name;
				program.Path = name + ".exe";
				list.Add(program);
			}
			// The editor comes from the StartupPrograms property of Startup.Config and opens a
			// modal dialog.
			UITypeEditor editor = (UITypeEditor)TypeDescriptor.GetProperties(typeof(Startup.Config))["StartupPrograms"].GetEditor(typeof(UITypeEditor));
			Assert.Equal(UITypeEditorEditStyle.Modal, editor.GetEditStyle(null));
			Grid grid = new Grid();
			grid.Show = delegate(Control form)
			{
				ListView view = XMarkTests.Field<ListView>(form, "listView1");
				// The first button adds a new program to the end of the list.
				XMarkTests.Field<Button>(form, "xpButton1").PerformClick();
				// Selecting a row puts its program, the item's Tag, into the dialog's property
				// grid.
				view.Items[0].Selected = true;
				Assert.Same(view.Items[0].Tag, XMarkTests.Field<PropertyGrid>(form, "propertyGrid1").SelectedObject);
				// The second button removes the selected program, One, so Two becomes row 0.
				XMarkTests.Field<Button>(form, "xpButton2").PerformClick();
				view.Items[0].Selected = true;
				Startup.StartupProgram two = (Startup.StartupProgram)view.Items[0].Tag;
				two.Enabled = false;
				two.Key = Startup.RegKey.User;
				// Changing properties in code raises no grid event, so the handler is called
				// directly to refresh the row.
				form.GetType().GetMethod("propertyGrid1_PropertyValueChanged", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] {null, null});
				// Image 1 marks a disabled program, and the second column shows the key.
				Assert.Equal(1, view.Items[0].ImageIndex);
				Assert.Equal("User", view.Items[0].SubItems[1].Text);
				((Dialog)form).OKBtn.PerformClick();
			};
			object edited = editor.EditValue(grid, grid, list);
			// OK returns the edited list, with One removed, Two changed and the new item last.
			Assert.Equal("Two, User, Two.exe, Disabled · New Item 2, System, , Enabled", edited.ToString());
			// The list passed in is unchanged, because the dialog worked on a copy.
			Assert.Equal("One, System, One.exe, Enabled · Two, System, Two.exe, Enabled", list.ToString());
			grid.Show = delegate(Control form)
			{
				XMarkTests.Field<Button>(form, "xpButton1").PerformClick();
				((Dialog)form).CancelBtn.PerformClick();
			};
			// Cancel returns the original object, without the item that was added.
			Assert.Same(list, editor.EditValue(grid, grid, list));
			Assert.Equal(2, list.Count);
		}

		[Fact]
		public void TheGridEditsDrivesAsFlagsAndOffersStandardChunkSizes()
		{
			AutoRun.Config c = new AutoRun.Config();
			PropertyDescriptor drives = TypeDescriptor.GetProperties(c)["DisableAutoRunForDrives"];
			UITypeEditor editor = (UITypeEditor)drives.GetEditor(typeof(UITypeEditor));
			// The drive letters are edited as flags in a drop-down list of check boxes.
			Assert.IsType<FlagsEditor>(editor);
			Grid grid = new Grid();
			string items = "";
			grid.Show = delegate(Control list)
			{
				CheckedListBox boxes = (CheckedListBox)list;
				foreach (object item in boxes.Items)
					items += item;
				// The last of the 26 boxes is Z.
				boxes.SetItemChecked(boxes.Items.Count - 1, true);
			};
			// EditValue returns the new flags; they are stored through the descriptor like a grid
			// edit would.
			drives.SetValue(c, editor.EditValue(grid, grid, c.DisableAutoRunForDrives));
			Assert.Equal("ABCDEFGHIJKLMNOPQRSTUVWXYZ", items);
			Assert.Equal(NoDriveAutoRun.Z, c.DisableAutoRunForDrives);
			TypeConverter chunk = TypeDescriptor.GetProperties(typeof(MemoryMgmt.Config))["ChunkSize"].Converter;
			Assert.True(chunk.GetStandardValuesSupported(null));
			// Converting text gives an int, so 48 compares equal to the boxed result.
			Assert.Equal(48, chunk.ConvertFrom("48"));
			Assert.Equal(new object[] {0, 1, 2, 4, 8, 16, 32, 48, 64, 128, 256, 512, 1024}, new ArrayList(chunk.GetStandardValues()).ToArray());
			// Text that is not a number throws FormatException instead of falling back to a
			// default.
			Assert.Throws<FormatException>(delegate { chunk.ConvertFrom("big"); });
		}
	}
}
