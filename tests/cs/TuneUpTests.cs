/*
 * Drives the tune-up screen end to end: the main window with the tune-up plug-in attached, a
 * service process started once for the class, and the dialogs the screen opens, answered through
 * XMarkTests.Answering. TuneService is the class fixture: it puts the tweaks assembly where the
 * service loads server plug-ins, gives the service a private registry folder, starts it under mono
 * and waits for its port. Disposing it stops the service with a Kill file. Each test's constructor
 * first clears what an earlier test left in the startup folder, then copies in the password file
 * and the report stylesheets, and Dispose removes them again. Screen opens the screen through the
 * plug-in's link and hands it to the test body. Click calls private handlers by name, and Tweaks,
 * Only and Grid read and set the tweak tree and its property grid.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Runtime.Remoting;
using System.Threading;
using System.Windows.Forms;
using AxSHDocVw;
using Cylerio.XMark;
using Cylerio.XMark.Plugins;
using Cylerio.XMark.TuneUp;
using Cylerio.XMark.Tweaks;
using Preset = Cylerio.XMark.TuneUp.Preset;
using Xunit;

namespace CSTests
{
    // The Tune-Up screen in X-Mark's window, against a service started here on TCP 7072 whose
    // registry is a temporary folder holding the Active Desktop key alone (the other tweaks report
    // their missing keys). The screen's folders are those of Application.StartupPath, the test
    // host's: each test lays them out and takes them away.
    public class TuneUpTests : IClassFixture<TuneUpTests.TuneService>, IDisposable
    {
        public class TuneService : IDisposable
        {
            static readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;
            /// <summary>
            /// A random folder name gives each fixture run a fresh registry.
            /// </summary>
            readonly string reg = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            readonly Process service;

            public TuneService()
            {
                Assert.False(ServiceTests.Open(), "TCP port 7072 is in use (another X-Mark service?); the Tune-Up tests need it free.");
                // The service loads its server tune plug-ins from this folder under its working
                // directory. The copy overwrites any earlier one.
                Directory.CreateDirectory(Path.Combine(Dir, "Plugins/Server/Tune"));
                File.Copy(typeof(ActiveDesktop).Assembly.Location, Path.Combine(Dir, "Plugins/Server/Tune/Cylerio.XMark.Tweaks.dll"), true);
                // Only this key path exists in the Mono-style registry tree under the temporary
                // home.
                Directory.CreateDirectory(Path.Combine(reg, ".mono/registry/CurrentUser/software/microsoft/windows/currentversion/policies/explorer"));
                ProcessStartInfo start = new ProcessStartInfo("mono", "Service.exe");
                start.WorkingDirectory = Dir;
                start.UseShellExecute = false;
                // Both variables point at the temporary folder, so the service reads and writes
                // that registry and not the user's.
                start.EnvironmentVariables["HOME"] = reg;
                start.EnvironmentVariables["MONO_REGISTRY_PATH"] = reg;
                service = Process.Start(start);
                for (int i = 0; !ServiceTests.Open(); i++)
                {
                    // A constructor that throws leaves no fixture for xUnit to dispose, so it
                    // cleans up itself before throwing.
                    if (i == 50) { Dispose(); throw new TimeoutException("The service did not open TCP port 7072."); }
                    Thread.Sleep(200);
                }
            }

            public void Dispose()
            {
                string kill = Path.Combine(Dir, "Kill");
                // The Kill file asks the service to stop. If it has not exited after ten seconds,
                // it is killed.
                File.CreateText(kill).Close();
                if (!service.WaitForExit(10000)) service.Kill();
                // The Kill file is removed afterwards, so a later host or service does not stop at
                // once.
                File.Delete(kill);
                Directory.Delete(reg, true);
            }
        }

        /// <summary>
        /// The startup folder under which the screen keeps its Tune, Reports, Temp and Data
        /// folders.
        /// </summary>
        static readonly string Home = Application.StartupPath;

        public TuneUpTests()
        {
            // Cleans up first, in case an earlier run stopped before its own Dispose.
            Dispose();
            // File.Copy without overwrite would throw if the file were still there, which the
            // Dispose above prevents.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Password.xml"), Path.Combine(Home, "Password.xml"));
            // The report stylesheets come from the shipped reports folder, five levels above the
            // test output.
            string xsl = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../bin/XMark/Reports/Tune");
            Directory.CreateDirectory(Path.Combine(Home, "Reports/Tune"));
            foreach (string f in Directory.GetFiles(xsl, "*.xsl"))
                File.Copy(f, Path.Combine(Home, "Reports/Tune", Path.GetFileName(f)));
        }

        public void Dispose()
        {
            // Removes the folders the screen creates.
            foreach (string d in new[] { "Tune", "Temp", "Reports" })
                if (Directory.Exists(Path.Combine(Home, d))) Directory.Delete(Path.Combine(Home, d), true);
            string data = Path.Combine(Home, "Data");
            if (Directory.Exists(data))
            {
                // Only these two files are removed from Data. The folder itself goes only when
                // nothing else remains in it, since it may hold files this class did not create.
                File.Delete(Path.Combine(data, "TuneUpCount.xml"));
                File.Delete(Path.Combine(data, "TuneUpApplyCount.xml"));
                if (Directory.GetFileSystemEntries(data).Length == 0) Directory.Delete(data);
            }
            File.Delete(Path.Combine(Home, "Password.xml"));
        }

        static void Click(object o, string handler)
        {
            // Handlers take a sender and an argument, and both are passed as null.
            o.GetType().GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(o, new object[] { null, null });
        }

        static T Field<T>(object o, string name) => XMarkTests.Field<T>(o, name);

        /// <summary>
        /// Tweaks are the second-level nodes under their category nodes, so their paths read like
        /// Shell/Active Desktop.
        /// </summary>
        static IEnumerable<TreeNode> Tweaks(TuneUpControl s) =>
            Field<TreeView>(s, "treeView1").Nodes.Cast<TreeNode>().SelectMany(c => c.Nodes.Cast<TreeNode>());

        // Leaves the one tweak checked and selected, as a user clicks it.
        static void Only(TuneUpControl s, string path)
        {
            // Checks exactly the node with this path and unchecks every other tweak.
            foreach (TreeNode n in Tweaks(s)) n.Checked = n.FullPath == path;
            // Selecting the node shows its configuration in the property grid.
            Field<TreeView>(s, "treeView1").SelectedNode = Tweaks(s).First(n => n.Checked);
        }

        /// <summary>
        /// The cast holds only while the Active Desktop tweak is the selected node.
        /// </summary>
        static ActiveDesktop.Config Grid(TuneUpControl s) => (ActiveDesktop.Config)Field<PropertyGrid>(s, "propertyGrid1").SelectedObject;

        /// <summary>
        /// X-Mark's window with the plug-in attached as X-Mark attaches it; job runs once its link
        /// has opened the screen, answer gets each dialog but the load errors (closed, their
        /// titles kept in errors). Returns the messages shown.
        /// </summary>
        static List<string> Screen(Action<Form> answer, Action<TuneUpControl> job, List<string> errors = null)
        {
            // The plug-in attaches to a real main window, which is shown before the link is
            // clicked.
            MainForm form = new MainForm();
            TuneUp plugin = new TuneUp();
            plugin.Attach(form);
            form.Show();
            // A dialog goes to answer only the first time the callback meets it, since the same
            // open form can reach the callback again.
            HashSet<Form> seen = new HashSet<Form>();
            try
            {
                return XMarkTests.Answering(f =>
                {
                    // The main window itself is never answered or closed.
                    if (f is MainForm) return;
                    // Load-error windows are closed even when no errors list is given.
                    if (f is Errors) { if (errors != null) errors.Add(f.Text); f.Close(); }
                    else if (answer == null) f.Close();
                    else if (seen.Add(f)) answer(f);
                }, () =>
                {
                    // The link opens the screen's tab, and the screen is that tab's first control.
                    Click(plugin, "link_LinkClicked");
                    job((TuneUpControl)form.GetTabControl().SelectedTab.Controls[0]);
                });
            }
            finally
            {
                // Detaching must remove the tab the link added, leaving two pages.
                plugin.Detach();
                Assert.Equal(2, form.GetTabControl().TabPages.Count);
                form.Dispose();
            }
        }

        [Fact]
        public void TheLinkOpensTheScreenOnThisMachineWithTheTweaksTreeAndTheSelectedConfig()
        {
            List<string> errors = new List<string>();
            List<string> said = Screen(null, s =>
            {
                // The screen opens as the third tab. The second is the browser.
                TabControl tabs = s.mainForm.GetTabControl();
                Assert.Equal(2, tabs.SelectedIndex);
                Assert.Equal("Browser", tabs.TabPages[1].Text);
                // Attaching also adds this item under the first menu.
                Assert.Contains("System &Tune-Up...", s.mainForm.GetMainMenu().MenuItems[0].MenuItems.Cast<MenuItem>().Select(m => m.Text));
                Assert.Equal("System Tune-Up for " + Dns.GetHostName(), Field<Label>(s, "label1").Text);
                // Six tweaks in two categories, in this order.
                Assert.Equal(new[] { "Shell/Active Desktop", "Shell/Auto-Run", "Shell/Productivity", "System/Internet and Network", "System/Memory Management", "System/Startup and Shutdown" },
                    Tweaks(s).Select(n => n.FullPath));
                // Every tweak and every category starts checked.
                Assert.True(Tweaks(s).All(n => n.Checked && n.Parent.Checked));
                Only(s, "Shell/Active Desktop");
                // The config is a remoting proxy, so grid edits reach the object living in the
                // service.
                Assert.True(RemotingServices.IsTransparentProxy(Grid(s)));
                // ClassicShell reads false from the temporary registry.
                Assert.False(Grid(s).ClassicShell);
            }, errors);
            // Nothing is said. Tweaks whose keys are missing open load-error windows, Productivity
            // among them, while Active Desktop, whose key exists, opens none.
            Assert.Empty(said);
            Assert.Contains("Errors - Load - Productivity", errors);
            Assert.DoesNotContain("Errors - Load - Active Desktop", errors);
        }

        [Fact]
        public void ApplyBacksUpAndWritesThreeTimesResetReloadAndBestSettingsChangeTheGrid()
        {
            List<string> said = Screen(null, s =>
            {
                Only(s, "Shell/Active Desktop");
                // Applying replaces the grid's object with the one the apply produced, and
                // ClassicShell stays true on it.
                ActiveDesktop.Config before = Grid(s);
                before.ClassicShell = true;
                Click(s, "xpLink2_LinkClicked");
                // The grid shows the Config that the Apply made, so later edits are kept.
                Assert.NotSame(before, Grid(s));
                Assert.True(Grid(s).ClassicShell);
                // Restoring defaults turns ClassicShell off, giving the second message.
                Click(s, "xpLink9_LinkClicked");
                Assert.False(Grid(s).ClassicShell);
                // Reloading from the registry brings back the true that the apply wrote, giving
                // the third message.
                Click(s, "xpLink1_LinkClicked");
                Assert.True(Grid(s).ClassicShell);
                // Three more applies: the first two succeed and the third hits the apply limit,
                // giving messages four to six.
                for (int i = 0; i < 3; i++) Click(s, "xpLink2_LinkClicked");
                // Three successful applies in all made three backup folders. Each holds one file,
                // named category.name.xml, for the one checked tweak.
                string[] backups = Directory.GetDirectories(Path.Combine(Home, "Tune/Backups"));
                Assert.Equal(3, backups.Length);
                Assert.Equal(new[] { "Shell.Active Desktop.xml" }, Directory.GetFiles(backups[0]).Select(Path.GetFileName));
                // This menu handler shows no message and leaves ClassicShell false.
                Click(s, "menuItem2_Click");
                Assert.False(Grid(s).ClassicShell);
                // Memory Management's best settings need kernel32: nothing catches its error.
                Tweaks(s).First(n => n.Text == "Memory Management").Checked = true;
                // The handler runs through reflection, so the kernel32 failure arrives wrapped in
                // TargetInvocationException. The best-settings message is still the last one said.
                Exception e = Assert.Throws<TargetInvocationException>(() => Click(s, "menuItem1_Click"));
                Assert.IsType<EntryPointNotFoundException>(e.InnerException);
            });
            const string applied = "Settings were applied to the registry and a backup was made for the selected items.";
            Assert.Equal(new[] { applied, "Default settings were restored for the selected items.", "Settings were reloaded from the registry for the selected items.", applied, applied },
                said.Take(5));
            Assert.StartsWith("The limit has been reached for how many times you can apply settings.", said[5]);
            Assert.StartsWith("Best settings were applied", said[6]);
        }

        [Fact]
        public void RestoreBackupReloadsAndPresetsAreSavedListedLoadedAndDeleted()
        {
            string description = null;
            List<string> said = Screen(f =>
            {
                // The preset dialog gets a name and a description and closes with OK.
                Preset preset = f as Preset;
                if (preset != null)
                {
                    preset.textBox1.Text = "Fast";
                    preset.textBox2.Text = "Desktop only";
                    preset.DialogResult = DialogResult.OK;
                    return;
                }
                // Backups: the newest, Restore; Presets: the only one, each button, Close. Clicked
                // after this tick, so that the timer answers their messages.
                Field<ListView>(f, "listView1").Items[0].Selected = true;
                // The Presets dialog shows the selected preset's description in label4.
                description = f is Presets ? Field<Label>(f, "label4").Text : null;
                f.BeginInvoke((MethodInvoker)delegate
                {
                    // BeginInvoke queues these clicks until after this callback returns, so the
                    // messages they raise reach the answering timer.
                    foreach (string b in f is Presets ? new[] { "xpButton1", "xpButton2", "xpButton7", "xpButton6", "xpButton3", "xpButton4", "xpButton5" } : new[] { "xpButton1" })
                        Field<Button>(f, b).PerformClick();
                });
            }, s =>
            {
                // Two applies give messages one and two and leave two backups.
                Only(s, "Shell/Active Desktop");
                Grid(s).ClassicShell = true;
                Click(s, "xpLink2_LinkClicked");
                Grid(s).ClassicShell = false;
                Click(s, "xpLink2_LinkClicked");
                // Restoring the first listed backup brings ClassicShell back to true.
                Click(s, "xpLink8_LinkClicked");
                Assert.True(Grid(s).ClassicShell);
                // The preset is saved in a folder named after the text typed in the dialog.
                Click(s, "xpLink11_LinkClicked");
                Assert.True(File.Exists(Path.Combine(Home, "Tune/Presets/Fast/Preset.xml")));
                // The user renames its folder: the list still shows "Fast", the buttons act on the folder.
                Directory.Move(Path.Combine(Home, "Tune/Presets/Fast"), Path.Combine(Home, "Tune/Presets/Desktop"));
                // Restoring defaults turns ClassicShell off, so the preset load below shows in the
                // grid.
                Click(s, "xpLink9_LinkClicked");
                // The Presets dialog's buttons load the preset, which turns ClassicShell back on,
                // and delete its folder.
                Click(s, "xpLink12_LinkClicked");
                Assert.True(Grid(s).ClassicShell);
            });
            // The description was read while the preset was selected.
            Assert.Equal("Desktop only", description);
            Assert.False(Directory.Exists(Path.Combine(Home, "Tune/Presets/Desktop")));
            Assert.Equal(new[] { "The backup was restored.", "Default settings were restored for the selected items.",
                "Settings were saved for:" + Environment.NewLine + "» Shell - Active Desktop" + Environment.NewLine },
                said.Skip(2).Take(3));
            // The export and import buttons are refused, and the second delete finds no preset
            // left.
            Assert.StartsWith("You cannot export presets in this trial version.", said[5]);
            Assert.StartsWith("You cannot import presets in this trial version.", said[6]);
            Assert.Equal("There are no presets to delete.", said[7]);
        }

        [Fact]
        public void ReportsAsXmlThroughTheStylesheetOrAsTextThreeTimesViewedInTheBrowser()
        {
            bool text = false;
            // The report dialog checks its first radio button unless text is set, then closes with
            // OK.
            List<string> said = Screen(f =>
            {
                ((ReportOptions)f).radioButton1.Checked = !text;
                f.DialogResult = DialogResult.OK;
            }, s =>
            {
                Only(s, "Shell/Active Desktop");
                AxWebBrowser browser = (AxWebBrowser)s.mainForm.GetWebBrowserControl();
                // The report opens in the browser tab, index 1.
                Click(s, "xpLink4_LinkClicked");
                Assert.Equal(1, s.mainForm.GetTabControl().SelectedIndex);
                mshtml.HTMLDocument page = (mshtml.HTMLDocument)browser.Document;
                Assert.Equal("System Tune-Up for " + Dns.GetHostName(), page.title);
                Assert.Contains("ClassicShell", ((mshtml.HTMLElement)page.body).innerText);
                // The XML report points at the Printable stylesheet that the constructor copied
                // into Reports/Tune.
                Assert.Contains("<?xml-stylesheet type=\"text/xsl\" href=\"Printable.xsl\"?>", File.ReadAllText(Path.Combine(Home, "Reports/Tune/Printable.xml")));
                text = true;
                // A property without a value is listed with an empty one.
                TreeNode startup = Tweaks(s).First(n => n.Text == "Startup and Shutdown");
                // The tweak object sits in the node's Tag. One property is set to null there to
                // test the row for a missing value.
                startup.Checked = true;
                ((Startup.Config)((ITuneUp)startup.Tag).Configuration).StartupPrograms = null;
                Click(s, "xpLink4_LinkClicked");
                Assert.EndsWith("Report.txt", ((mshtml.HTMLDocument)browser.Document).url);
                string report = File.ReadAllText(Path.Combine(Home, "Reports/Tune/Report.txt"));
                Assert.StartsWith("SYSTEM TUNE-UP FOR " + Dns.GetHostName().ToUpper(), report);
                // Values start at a fixed column: the 13-character " ClassicShell" plus 18 spaces
                // reaches column 31, as does the 16-character " StartupPrograms" plus 15.
                Assert.Contains(" ClassicShell" + new string(' ', 18) + "False", report);
                Assert.Contains(" StartupPrograms" + new string(' ', 15), report);
                // This is the third report. The next call is the fourth, which hits the
                // three-report limit and gives the first message.
                Click(s, "xpLink4_LinkClicked");
                Click(s, "xpLink4_LinkClicked");
                object none = null;
                // Moves the browser away, so the next handler's effect can be seen.
                browser.Navigate("about:blank", ref none, ref none, ref none, ref none);
                // This handler puts the last report back into the browser.
                Click(s, "xpLink5_LinkClicked");
                Assert.EndsWith("Report.txt", ((mshtml.HTMLDocument)browser.Document).url);
                // This handler is refused, giving the second message.
                Click(s, "xpLink6_LinkClicked");
            });
            Assert.Equal(2, said.Count);
            Assert.StartsWith("The 3-report limit has been reached.", said[0]);
            Assert.StartsWith("You cannot copy reports in this trial version.", said[1]);
        }

        [Fact]
        public void ConnectToTakesAnAddressAndPasswordAndAWrongPasswordCannotConnect()
        {
            // The login dialog gets the local address and whichever password is current.
            string password = "wrong";
            List<string> said = Screen(f =>
            {
                ((Login)f).autoTextBox1.Text = "127.0.0.1";
                ((Login)f).textBox2.Text = password;
                f.DialogResult = DialogResult.OK;
            }, s =>
            {
                // A wrong password leaves the tree empty and the third task group disabled, with
                // one error message.
                Click(s, "xpLink3_LinkClicked");
                Assert.Empty(Tweaks(s));
                Assert.False(Field<Control>(s, "xpTaskPaneGroup3").Enabled);
                password = "xmark";
                Click(s, "xpLink3_LinkClicked");
                // With the right password, the label names the address and all six tweaks return.
                Assert.Equal("System Tune-Up for 127.0.0.1", Field<Label>(s, "label1").Text);
                Assert.Equal(6, Tweaks(s).Count());
                Assert.True(Field<Control>(s, "xpTaskPaneGroup3").Enabled);
            });
            // The single message carries the address it tried.
            Assert.Contains(" - Error connecting to system. Make sure the XMark service is started on the target system (127.0.0.1)", Assert.Single(said));
        }

        [Fact]
        public void ReloadTreeRebuildsTheTreeFromTheService()
        {
            Screen(null, s =>
            {
                // Only leaves one tweak checked before the reload.
                Only(s, "Shell/Active Desktop");
                TreeNode old = Tweaks(s).First();
                // Reloading rebuilds every node: all six come back checked, undoing Only, and none
                // is the old node object.
                Click(s, "xpLink13_LinkClicked");
                Assert.Equal(6, Tweaks(s).Count(n => n.Checked));
                Assert.DoesNotContain(old, Tweaks(s));
            });
        }

        [Fact]
        public void FindTuneUpTakesCategorySlashNameInAnyCase()
        {
            // No service or window is needed. The lookup walks the tree's nodes and matches
            // category/name without regard to case.
            TuneUpControl s = new TuneUpControl();
            ActiveDesktop tweak = new ActiveDesktop();
            Field<TreeView>(s, "treeView1").Nodes.Add("Shell").Nodes.Add("Active Desktop").Tag = tweak;
            // A bare category name matches no tweak and returns null.
            Assert.Same(tweak, s.FindTuneUp("shell/ACTIVE DESKTOP"));
            Assert.Null(s.FindTuneUp("Shell"));
            s.Dispose();
        }

        [Fact]
        public void TheTextReportListsEachCategoryTweakAndSetValueInColumns()
        {
            // Property elements are set in place without being created, so Property is a value
            // type. Unread is left with no value, and StartupPrograms holds two parts split by a
            // middle dot.
            Cylerio.XMark.TuneUp.XML.Property[] properties = new Cylerio.XMark.TuneUp.XML.Property[3];
            properties[0].Name = "ClassicShell";
            properties[0].Value = "True";
            properties[1].Name = "Unread";
            properties[2].Name = "StartupPrograms";
            properties[2].Value = "A·B";
            Cylerio.XMark.TuneUp.XML.System sys = new Cylerio.XMark.TuneUp.XML.System();
            sys.Name = "box";
            sys.Categories = new Cylerio.XMark.TuneUp.XML.Category[1];
            sys.Categories[0].Name = "Shell";
            sys.Categories[0].Tweaks = new Cylerio.XMark.TuneUp.XML.Tweak[1];
            sys.Categories[0].Tweaks[0].Name = "Desktop";
            sys.Categories[0].Tweaks[0].Properties = properties;
            TuneUpControl s = new TuneUpControl();
            // SaveReport is private. With FormatTXT it writes Reports/Tune/Report.txt under the
            // startup folder.
            typeof(TuneUpControl).GetMethod("SaveReport", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(s, new object[] { ReportFlags.FormatTXT, sys });
            s.Dispose();
            string copy = "Copyright © 2003 Cylerio Software. All Rights Reserved.";
            // The title is in capitals, underlined with 22 asterisks, its own length. Next come
            // the category over carets and the tweak over dashes, then the PROPERTY and VALUE rows
            // with values at column 31. Unread, whose value is null, gets no row. A·B puts A on
            // its row and B on a new row indented 31. The report ends with two blank lines and the
            // notice under underscores of its length.
            Assert.Equal(new[] { "SYSTEM TUNE-UP FOR BOX", new string('*', 22), "SHELL", "^^^^^", " Desktop", " -------",
                " PROPERTY" + new string(' ', 22) + "VALUE", " ClassicShell" + new string(' ', 18) + "True" + new string(' ', 24),
                " StartupPrograms" + new string(' ', 15) + "A", new string(' ', 31) + "B", "", "", new string('_', copy.Length), copy },
                File.ReadAllLines(Path.Combine(Home, "Reports/Tune/Report.txt")));
        }

        [Fact]
        public void APresetNameThatIsEmptyDotsOrHoldsASeparatorIsRefusedAndAnOldOneStaysUnlessOverwritten()
        {
            // A bare screen with a new main window is enough for the preset handler to show its
            // dialogs.
            TuneUpControl s = new TuneUpControl();
            s.mainForm = new MainForm();
            // An existing preset folder, so the last name triggers the overwrite question.
            Directory.CreateDirectory(Path.Combine(Home, "Tune/Presets/Kept"));
            string name = null;
            List<string> said = XMarkTests.Answering(f =>
            {
                ((Preset)f).textBox1.Text = name;
                f.DialogResult = DialogResult.OK;
            }, () =>
            {
                // The names are tried in turn: empty, dots only, two with separator characters,
                // then the existing one.
                foreach (string n in new[] { "", "..", "a/b", "a:b", "Kept" })
                {
                    name = n;
                    Click(s, "xpLink11_LinkClicked");
                }
            });
            s.Dispose();
            const string invalid = "An invalid name was entered for the preset name. The name ";
            // Each refusal names the rule broken. Kept only brings the overwrite question.
            Assert.Equal(new[] { invalid + "should not be empty.", invalid + "should not be made of dots and spaces only.", invalid + "contains the invalid character: /", invalid + "contains the invalid character: :",
                "A preset with that name already exists. Overwrite it?" }, said);
            // No refused name created a folder, and Kept is still in place.
            Assert.Equal(new[] { "Kept" }, Directory.GetDirectories(Path.Combine(Home, "Tune/Presets")).Select(Path.GetFileName));
        }
    }
}
