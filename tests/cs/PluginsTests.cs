/*
 * Tests the plug-in layer: a manager that loads plug-in assemblies from a folder, the bias enum's
 * aliases, a system-information loader, three collections that report changes, the helper that
 * attaches a plug-in's link, group link and menu item to the main window, and the proxy setup that
 * asks for credentials. PluginFolder compiles a tiny IPlugin into a named subfolder and returns
 * the path relative to the base directory, which the manager tests pass to LoadPlugins.
 * TestMainForm stands in for the window that WizardBase reaches through its static MainForm and
 * the IMainForm methods. The proxy test drives its dialogs through XMarkTests.Answering, which
 * hands each shown form to a callback.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Cylerio.NETXP.Controls;
using Cylerio.Support.Web;
using Cylerio.Support.WinForms;
using Cylerio.XMark.Plugins;
using Microsoft.CSharp;
using Xunit;

namespace CSTests
{
    public class PluginsTests
    {
        // A folder below the program's folder holding the tiny plug-in, built from source.
        static string PluginFolder(string name)
        {
            // Each name gets its own folder and assembly. CreateDirectory does nothing when the
            // folder exists, so a rerun compiles over the old DLL.
            string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PluginsTests", name);
            Directory.CreateDirectory(folder);
            // The source is compiled against System.dll and the assembly that defines IPlugin so
            // it can implement that interface. The output DLL is named after the folder.
            CompilerParameters options = new CompilerParameters(new[] { "System.dll", typeof(IPlugin).Assembly.Location }, Path.Combine(folder, name + ".dll"));
            // The source holds one IPlugin (Tiny) and one class that is not a plug-in, so the load
            // test can show that only IPlugin types are listed. The static Disposed counter makes
            // Dispose visible from outside. GetPluginInfo only echoes what SetPluginInfo stored.
            CompilerResults results = new CSharpCodeProvider().CompileAssemblyFromSource(options,
                "using Cylerio.XMark.Plugins; public class NotAPlugin {} public class Tiny : IPlugin, System.IDisposable { public static int Disposed; PluginInfo info;" +
                " public object Settings { get; set; } public void SaveSettings() {} public void LoadSettings() {} public void Dispose() { Disposed++; }" +
                " public void SetPluginInfo(PluginInfo i) { info = i; } public void GetPluginInfo(out PluginInfo i) { i = info; } }");
            // A compile error fails the test here instead of showing up later as an empty plug-in
            // list.
            Assert.Empty(results.Errors);
            // The path is relative to the base directory, which is the form the tests pass to
            // LoadPlugins.
            return Path.Combine("PluginsTests", name);
        }

        [Fact]
        public void PluginManagerLoadsListsAndFreesTheFolder()
        {
            PluginManager manager = new PluginManager();
            // The second argument is true, so load errors are raised rather than skipped, and a
            // clean folder must load without one.
            manager.LoadPlugins(PluginFolder("Good"), true);
            // NotAPlugin sits in the same assembly but is passed over, which leaves only Tiny.
            Assert.Single(manager.Plugins);
            IPlugin plugin = (IPlugin)manager.Plugins[0];
            PluginInfo info;
            // Tiny only hands back what it was given, so the name Tiny proves that the manager
            // called SetPluginInfo with the type's name.
            plugin.GetPluginInfo(out info);
            Assert.Equal("Tiny", info.Name);
            // FreePlugins disposes the plug-in exactly once. The counter is read by reflection
            // because Tiny's type exists only at run time.
            manager.FreePlugins();
            Assert.Equal(1, (int)plugin.GetType().GetField("Disposed").GetValue(null));
            // Initialize after a free leaves the list empty.
            manager.Initialize();
            Assert.Empty(manager.Plugins);
            // A null lease means the manager never expires while its remoting host is alive.
            Assert.Null(manager.InitializeLifetimeService());
        }

        [Fact]
        public void LoadPluginsSkipsABadDllOrThrowsItWhenErrorsAreShown()
        {
            // A text file with a .dll name is written beside the good plug-in, so the folder holds
            // one loadable file and one unloadable file.
            string folder = PluginFolder("Bad");
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder, "Broken.dll"), "not an assembly");
            PluginManager manager = new PluginManager();
            // With errors not shown, the broken file is skipped and the good one still loads.
            manager.LoadPlugins(folder, false);
            Assert.Single(manager.Plugins);
            // The list is cleared so the next load starts from empty.
            manager.Initialize();
            // With errors shown, the load throws and its message names the broken file. The list
            // still holds one plug-in after the throw.
            Exception e = Assert.ThrowsAny<Exception>(() => manager.LoadPlugins(folder, true));
            Assert.Contains("Broken.dll", e.Message);
            Assert.Single(manager.Plugins);
        }

        [Fact]
        public void TuneUpBiasAliasesAreTheThreeChoices()
        {
            // Each row maps four alias names onto one of the three real values: Quality, Speed and
            // Both.
            Assert.Equal(new[] { TuneUpBias.Quality, TuneUpBias.Quality, TuneUpBias.Quality, TuneUpBias.Quality },
                new[] { TuneUpBias.UserVals, TuneUpBias.Best, TuneUpBias.Safe, TuneUpBias.Default });
            Assert.Equal(new[] { TuneUpBias.Speed, TuneUpBias.Speed, TuneUpBias.Speed, TuneUpBias.Speed },
                new[] { TuneUpBias.Minimal, TuneUpBias.Boost, TuneUpBias.Performance, TuneUpBias.LowPerformance });
            Assert.Equal(new[] { TuneUpBias.Both, TuneUpBias.Both, TuneUpBias.Both, TuneUpBias.Both },
                new[] { TuneUpBias.MagicVals, TuneUpBias.Compromise, TuneUpBias.UserExperience, TuneUpBias.HighPerformance });
        }

        [Fact]
        public void WmiSysInfoLoadsNoInstancesWhereWmiFails()
        {
            // Where the WMI query fails, LoadInstances neither throws nor fills anything: the list
            // stays empty and the description stays empty.
            WMISysInfo info = new WMISysInfo();
            info.Create("Processor", "Hardware", "CPU", "Win32_Processor");
            info.LoadInstances();
            Assert.Empty(info.Instances);
            Assert.Equal("", info.Description);
        }

        /// <summary>
        /// Runs one fixed sequence of changes on any IList and checks the result. Add a and Add b
        /// give [a, b]. Insert(1, c) gives [a, c, b], so b sits at index 2. Remove(c) gives [a, b],
        /// RemoveAt(0) gives [b], and the second Remove(c) finds nothing and leaves [b]. Indexing
        /// past the end must throw ArgumentOutOfRangeException.
        /// </summary>
        static void CheckList(IList list, object a, object b, object c)
        {
            list.Add(a);
            list.Add(b);
            list.Insert(1, c);
            Assert.Same(c, list[1]);
            Assert.Equal(2, list.IndexOf(b));
            list.Remove(c);
            list.RemoveAt(0);
            // Removing an item that is no longer in the list must not throw.
            list.Remove(c);
            Assert.Same(b, list[0]);
            Assert.Single(list);
            Assert.Throws<ArgumentOutOfRangeException>(() => list[1]);
        }

        [Fact]
        public void CollectionsAddInsertRemoveIndexAndReportChanges()
        {
            // All three lists count into one number. CheckList makes six calls on each list, and
            // the total of 15 means five of those six raise Changed, for each of the three lists.
            int changed = 0;
            TuneUpErrorCollection errors = new TuneUpErrorCollection();
            PresetCollection presets = new PresetCollection();
            BackupCollection backups = new BackupCollection();
            errors.Changed += (s, e) => changed++;
            presets.Changed += (s, e) => changed++;
            backups.Changed += (s, e) => changed++;
            // The second error uses the full constructor. Its fields are not checked here.
            CheckList(errors, new TuneUpError(), new TuneUpError("m", "Shell/Tweak", "f", DateTime.Now, true), new TuneUpError());
            CheckList(presets, new Preset(), new Preset(), new Preset());
            CheckList(backups, new Backup(), new Backup(), new Backup());
            Assert.Equal(15, changed);
        }

        // The X-Mark window as WizardBase sees it: a first menu, the Home tab's task pane with three
        // groups (null past the last), and the wizards box.
        class TestMainForm : Form, IMainForm
        {
            /// <summary>
            /// The first top-level menu item is where WizardBase adds the plug-in's menu item.
            /// </summary>
            public MainMenu MainMenu1 = new MainMenu(new[] { new MenuItem("&File") });
            public TabControl Tabs = new TabControl();
            public XPTaskPane Pane = new XPTaskPane();
            public GroupBox Wizards = new GroupBox();
            public ArrayList Groups = new ArrayList();
            /// <summary>
            /// HandleException stores the last error here instead of showing it, so a test can
            /// assert that attaching reported none.
            /// </summary>
            public Exception Error;

            public TestMainForm()
            {
                Menu = MainMenu1;
                Tabs.TabPages.Add(new TabPage("Home"));
                Tabs.TabPages[0].Controls.AddRange(new Control[] { Pane, Wizards });
                Controls.Add(Tabs);
                // Three groups are stacked 100 pixels apart. Growing the first group must push the
                // ones below it down, and the attach test measures that on the last group.
                for (int i = 0; i < 3; i++)
                {
                    XPTaskPaneGroup group = new XPTaskPaneGroup();
                    group.Top = 100 * i;
                    Pane.Controls.Add(group);
                    Groups.Add(group);
                }
            }

            public Form GetFormObject() => this;
            public void HandleException(Exception e, ErrorLevel level) { Error = e; }
            public TabControl GetTabControl() => Tabs;
            public Control GetTaskPane(TabPage page) => Pane;
            /// <summary>
            /// An index past the last group returns null. That null ends any walk over the groups.
            /// </summary>
            public Control GetTaskPaneGroup(Control pane, int index) => index < Groups.Count ? (Control)Groups[index] : null;
            public MainMenu GetMainMenu() => MainMenu1;
            public GroupBox GetWizards() => Wizards;
            public void Scale(Font font, Font baseFont) { }
            public Settings GetXMarkSettings() => new Settings();
            public void GetLicenseDetails(out int limit, out string key) { limit = 0; key = ""; }
            public object GetWebBrowserControl() => null;
        }

        [Fact]
        public void WizardBaseAttachesAndDetachesAPluginsLinkMenuItemAndGroupLink()
        {
            TestMainForm form = new TestMainForm();
            // WizardBase reaches the window through this static field, so the field must be set
            // before AttachTo runs.
            WizardBase.MainForm = form;
            Control first = (Control)form.Groups[0], last = (Control)form.Groups[2];
            Label row = new Label();
            // The first group gets two existing rows. The attached link shifts the second row, and
            // the test tracks that row.
            first.Controls.AddRange(new Control[] { new Label(), row });
            // step is the height one link adds: a scaled 16-pixel line plus a scaled 8-pixel gap.
            // The positions before attaching are kept for comparison afterwards.
            int rowTop = row.Top, firstHeight = first.Height, lastTop = last.Top, step = WizardBase.ScaleY(16) + WizardBase.ScaleY(8);
            XPLink link = new XPLink(), grplink = new XPLink();
            MenuItem item = new MenuItem("Plug-in");
            WizardBase.AttachTo(form, link, grplink, item);
            Assert.Null(form.Error);
            Assert.Same(first, link.Parent);
            // The link is placed a scaled 24 plus a scaled 8 below the group's top.
            Assert.Equal(WizardBase.ScaleY(24) + WizardBase.ScaleY(8), link.Top);
            // Attaching moves the tracked row down, grows the first group and moves the last
            // group, each by exactly step.
            Assert.Equal(new[] { rowTop + step, firstHeight + step, lastTop + step }, new[] { row.Top, first.Height, last.Top });
            Assert.Same(item, form.MainMenu1.MenuItems[0].MenuItems[0]);
            Assert.Same(form.Wizards, grplink.Parent);
            WizardBase.DetachFrom(form, link, grplink, item);
            Assert.Null(form.Error);
            Assert.Null(link.Parent);
            Assert.Null(grplink.Parent);
            // Detaching undoes every shift exactly, which relies on the same controls being passed
            // as to AttachTo.
            Assert.Equal(new[] { rowTop, firstHeight, lastTop }, new[] { row.Top, first.Height, last.Top });
            Assert.Empty(form.MainMenu1.MenuItems[0].MenuItems);
            // A wizards box that already holds three controls takes no more group links.
            form.Wizards.Controls.AddRange(new Control[] { new Label(), new Label(), new Label() });
            // With a null link and a null menu item, only the group link is tried, and a wizards
            // box already holding three controls leaves it unparented.
            WizardBase.AttachTo(form, null, grplink, null);
            Assert.Null(grplink.Parent);
            form.Dispose();
        }

        [Fact]
        public void ProxySettingsAskOnceForANewProxyAndKeepWhatOkGives()
        {
            // ProxyCfg is static and shared across tests, so it is reset before the run.
            ProxyCfg.UseProxy = false;
            Settings settings = new Settings();
            settings.UseProxyServer = true;
            settings.ProxyHost = "proxy.test";
            settings.ProxyPort = 3128;
            int asked = 0;
            bool ok = false;
            // Every Authenticate dialog gets the same three credentials. It is cancelled while ok
            // is false and accepted once ok is true. Any other form is ignored.
            XMarkTests.Answering(f =>
            {
                Authenticate dialog = f as Authenticate;
                if (dialog == null) return;
                asked++;
                dialog.ProxyUser.Text = "user";
                dialog.ProxyPassword.Text = "secret";
                dialog.ProxyDomain.Text = "dom";
                ((Button)(ok ? dialog.AcceptButton : dialog.CancelButton)).PerformClick();
            }, () =>
            {
                // A cancelled prompt leaves the proxy off.
                WebUtility.InitializeProxySettings(settings);
                Assert.False(ProxyCfg.UseProxy);
                ok = true;
                // The first call after ok prompts and keeps the credentials. The second finds them
                // already set and does not prompt, which is why asked ends at two and not three.
                WebUtility.InitializeProxySettings(settings);
                WebUtility.InitializeProxySettings(settings);
            });
            Assert.Equal(2, asked);
            Assert.True(ProxyCfg.UseProxy);
            // The host and port come from the settings, and the user, password and domain come
            // from the accepted dialog.
            Assert.Equal("proxy.test:3128 user secret dom", ProxyCfg.Server + ":" + ProxyCfg.Port + " " + ProxyCfg.User + " " + ProxyCfg.Password + " " + ProxyCfg.Domain);
        }
    }
}
