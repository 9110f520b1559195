/*
 * Drives the Bmark wizard attached to X-Mark's main form through its controls and checks what it
 * showed, what messages it raised and which rows it wrote to the data XML files. Private fields
 * and methods are reached by reflection, through the Field helper and the Private flags. WithData
 * puts the four shipped data files in place for a test, and Served also runs the service for tests
 * that really execute benchmarks. InXMark builds the main form, attaches the wizard, and passes
 * every form that Answering reports either to the test's answer callback (wizard forms) or to its
 * other callback. Steps that block or open windows are posted with Later so that the callbacks
 * keep being called while those steps run.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Cylerio.NETXP.Controls;
using Cylerio.XMark;
using Cylerio.XMark.Bmark;
using Cylerio.XMark.Processor;
using Xunit;
using static CSTests.XMarkTests;

namespace CSTests
{
    public class BmarkTests
    {
        /// <summary>
        /// Non-public instance members, used to invoke protected and private methods such as
        /// OnLinkClicked, SaveResults and Systems_Load.
        /// </summary>
        const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance;
        /// <summary>
        /// WithData copies these files in this order, so each one is in place before the next is
        /// added.
        /// </summary>
        static readonly string[] DataFiles = { "SysCfg.xml", "TestCfg.xml", "LocalSystem.xml", "LocalResult.xml" };
        /// <summary>
        /// Relative to the test binary's base directory, five levels up and then into the Bmark
        /// project's Data folder; it depends on where the build puts the test output.
        /// </summary>
        static readonly string Shipped = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../Cylerio.XMark.Bmark/Data");

        /// <summary>
        /// Bmark's shipped data files in the Data folder beside the program while test runs.
        /// </summary>
        static void WithData(Action test, int i = 0)
        {
            // Each call wraps one file in WithDataFile and copies the shipped file to the path it
            // gives, then recurses; only the innermost call, with i == 4, runs the test, so all
            // four copies exist while it runs.
            if (i == DataFiles.Length)
                test();
            else
                WithDataFile(DataFiles[i], path => { File.Copy(Path.Combine(Shipped, DataFiles[i]), path); WithData(test, i + 1); });
        }

        /// <summary>
        /// The service of the tests' folder, with the CPU test in its Plugins\Server\Tests.
        /// </summary>
        static void Served(Action use) => ServiceTests.RunService("ni_DoubleClick", use);

        /// <summary>
        /// X-Mark with Bmark attached; job opens the wizard, which answer drives at each tick
        /// (again: a wizard answered before). A timer does not tick while its own
        /// handler runs: what opens a window or runs the tests runs Later.
        /// </summary>
        static List<string> InXMark(Action<MainForm> job, Action<BmarkWizardForm, Testing, bool> answer, Action<Form> other = null)
        {
            MainForm form = new MainForm();
            BmarkWizard bmark = new BmarkWizard();
            // The wizard is attached before the form is shown, and job then reaches it through the
            // form's menu and links.
            bmark.Attach(form);
            form.Show();
            // Remembers the wizard form seen last, so a further call for the same instance passes
            // again = true while a newly opened wizard gets false on its first call.
            Form last = null;
            List<string> said = Answering(f =>
            {
                // Forms that are neither the wizard nor the main form, such as the address dialog
                // or an error list, go to other when one is given.
                BmarkWizardForm wiz = f as BmarkWizardForm;
                if (wiz != null)
                    answer(wiz, Field<Testing>(wiz, "testing1"), wiz == last);
                else if (f != form)
                    other?.Invoke(f);
                // Only a wizard changes last, so a dialog seen in between does not reset the again
                // flag.
                last = wiz ?? last;
            }, () => job(form));
            // Messages collected by Answering are returned, and tests count them by their text.
            bmark.Detach();
            form.Dispose();
            return said;
        }

        /// <summary>
        /// BeginInvoke posts the action to the control's message queue, so it runs after the
        /// current callback returns rather than inside it.
        /// </summary>
        static void Later(Control c, MethodInvoker action) => c.BeginInvoke(action);

        /// <summary>
        /// The rows of a data file, each as its values joined by |.
        /// </summary>
        static string[] Rows(string file)
        {
            DataSet ds = new DataSet();
            // ReadSchema keeps the column types stored in the file, so booleans come back as True
            // or False and numbers in their stored form.
            ds.ReadXml(Path.Combine(Application.StartupPath, "Data", file), XmlReadMode.ReadSchema);
            return ds.Tables[0].Rows.Cast<DataRow>().Select(r => string.Join("|", r.ItemArray)).ToArray();
        }

        static ListView List(Control c, string name) => Field<ListView>(c, name);

        static string[] Texts(ListView list) => list.Items.Cast<ListViewItem>().Select(i => i.Text).ToArray();

        static void Click(Control c, string name) => Field<XPButton>(c, name).PerformClick();

        /// <summary>
        /// The page index after the click shows whether validation let the wizard move on: a result
        /// of 0 means it stayed on the first page.
        /// </summary>
        static int Next(Wizard wiz)
        {
            wiz.NextButton.PerformClick();
            return wiz.WizardPages.SelectedIndex;
        }

        [Fact]
        public void TheWizardOpensFromLinkGroupLinkAndMenuAndStaysOnItsFirstPageUntilValid()
        {
            // Opens the wizard three times, twice through links and once through the menu, and
            // records the system list each time it opens.
            WithData(() =>
            {
                List<string[]> listed = new List<string[]>();
                List<int> pages = new List<int>();
                string[] added = null;
                Shortcut key = 0;
                List<string> said = InXMark(form =>
                {
                    // OnLinkClicked is protected, so it is invoked by reflection with the link's
                    // first Link, which raises LinkClicked without any mouse input.
                    MethodInfo click = typeof(LinkLabel).GetMethod("OnLinkClicked", Private);
                    // The first target is the second control of the first task-pane group on the
                    // first tab, since a group's first child is its title; the second is the first
                    // control of the wizards panel.
                    foreach (Control link in new[] { form.GetTaskPaneGroup(form.GetTaskPane(form.GetTabControl().TabPages[0]), 0).Controls[1], form.GetWizards().Controls[0] })
                        click.Invoke(link, new object[] { new LinkLabelLinkClickedEventArgs(((LinkLabel)link).Links[0]) });
                    MenuItem item = form.GetMainMenu().MenuItems[0].MenuItems[0];
                    key = item.Shortcut;
                    item.PerformClick();
                }, (wiz, testing, again) =>
                {
                    // Only the first call for each wizard acts; later calls for the same wizard
                    // return at once.
                    if (again) return;
                    Systems systems = Field<Systems>(wiz, "systems1");
                    ListView list = List(systems, "listView1");
                    listed.Add(Texts(list));
                    // Only the first wizard is driven through the add and remove steps; the second
                    // and third just record their list and close, which gives listed its three
                    // entries.
                    if (listed.Count > 1)
                        wiz.Close();
                    else
                        Later(wiz, () =>
                        {
                            // A system without tests, then none checked.
                            Click(systems, "xpButton1");
                            // Click returns only after the address dialog answered by other has
                            // closed, and SysCfg.xml then already holds both systems.
                            added = Rows("SysCfg.xml");
                            // The new system has no tests, so Next leaves the page at 0 and one
                            // "Cannot continue" message is raised; unchecking the last system
                            // below raises the second, so the count at the end is 2.
                            pages.Add(Next(wiz));
                            // Selects the added localhost entry, removes it with xpButton2, and
                            // then unchecks the one system that remains.
                            list.Items[1].Selected = true;
                            Click(systems, "xpButton2");
                            list.Items[0].Checked = false;
                            pages.Add(Next(wiz));
                            wiz.Close();
                        });
                }, f =>
                {
                    // Fills the address dialog's fields by their names and confirms with OK, which
                    // closes the dialog and lets the add step go on.
                    Field<TextBox>(f, "txtAddress").Text = "localhost";
                    Field<TextBox>(f, "txtPassword").Text = "xmark";
                    ((Cylerio.NETXP.Utility.Dialog)f).OKBtn.PerformClick();
                });
                // The system removed in the first opening does not appear when the wizard is
                // opened again.
                Assert.Equal(new[] { new[] { "127.0.0.1" }, new[] { "127.0.0.1" }, new[] { "127.0.0.1" } }, listed);
                Assert.Equal(new[] { "127.0.0.1|aahiaagnaagbaahcaagl|True", "localhost|aahiaagnaagbaahcaagl|True" }, added);
                Assert.Equal(new[] { 0, 0 }, pages);
                Assert.Equal(2, said.Count(s => s.StartsWith("Cannot continue. Make sure at least one system exists and is checked.")));
                // The menu item also carries the Ctrl+T shortcut.
                Assert.Equal(Shortcut.CtrlT, key);
            });
        }

        [Fact]
        public void BeginTestingRunsTheSelectedTestsThroughTheServiceAndSavesTheResult()
        {
            // Runs the one selected test of the first system through the service, then saves with
            // Finish, and checks the list icons, the progress and the stored result row.
            WithData(() => Served(() =>
            {
                string[] systems = null, tests = null;
                List<int> icons = new List<int>();
                int progress = 0;
                bool finishBefore = true, finishAfter = false;
                string unit = null;
                InXMark(form => form.GetMainMenu().MenuItems[0].MenuItems[0].PerformClick(), (wiz, testing, again) =>
                {
                    ListView list = List(testing, "listView2");
                    if (again)
                    {
                        // Later calls come in while the test is running and sample the first
                        // test's icon and the highest progress value seen.
                        if (list.Items.Count > 0) icons.Add(list.Items[0].ImageIndex);
                        progress = Math.Max(progress, Field<ProgressBar>(testing, "progressBar2").Value);
                        return;
                    }
                    Next(wiz);
                    // Finish is disabled on the testing page before anything has run.
                    finishBefore = wiz.OKBtn.Enabled;
                    systems = Texts(List(testing, "listView1"));
                    // Selecting the first system fills listView2 with that system's tests.
                    List(testing, "listView1").Items[0].Selected = true;
                    tests = Texts(list);
                    // The run is posted, so the callbacks can go on sampling while xpButton1 runs
                    // the tests.
                    Later(wiz, () =>
                    {
                        Click(testing, "xpButton1");
                        // After the run the first test's icon is read; icon 2 must have been seen
                        // during the run and 4 is the last one seen.
                        icons.Add(list.Items[0].ImageIndex);
                        unit = list.Items[0].SubItems[1].Text;
                        finishAfter = wiz.OKBtn.Enabled;
                        // Finish saves the result and closes the wizard, which ends InXMark.
                        wiz.OKBtn.PerformClick();
                    });
                });
                Assert.Equal(new[] { "127.0.0.1" }, systems);
                Assert.Equal(new[] { "Processor/Integer Math" }, tests);
                Assert.False(finishBefore);
                Assert.True(finishAfter);
                Assert.Contains(2, icons);
                Assert.Equal(4, icons.Last());
                // The run must have been seen at least half done.
                Assert.InRange(progress, 50, 100);
                string[] row = Rows("LocalResult.xml").Single().Split('|');
                // The result row holds -1 and 1 in its first two columns, the test name in the
                // third, the measured value in the fourth and the unit in the fifth.
                Assert.Equal(new[] { "-1", "1", "Processor/Integer Math", "operations/s" }, new[] { row[0], row[1], row[2], row[4] });
                Assert.Equal(unit, row[4]);
                // The fourth column holds the measured value, which must be positive.
                Assert.True(double.Parse(row[3]) > 0);
            }));
        }

        static void AddRow(string file, params object[] values)
        {
            string path = Path.Combine(Application.StartupPath, "Data", file);
            DataSet ds = new DataSet();
            ds.ReadXml(path, XmlReadMode.ReadSchema);
            ds.Tables[0].Rows.Add(values);
            ds.WriteXml(path, XmlWriteMode.WriteSchema);
        }

        [Fact]
        public void ChoosingAnotherSystemWhileTestingWaitsForItsTurnAndATestItsServiceLacksFails()
        {
            WithData(() => Served(() =>
            {
                // AddRow writes the file back with its schema, so the wizard loads the extra
                // localhost system and its one test, which its service does not have.
                AddRow("SysCfg.xml", "localhost", "aahiaagnaagbaahcaagl", true);
                AddRow("TestCfg.xml", "localhost", "Processor/Missing", true);
                string[] tests = null;
                int icon = -1;
                InXMark(form => form.GetMainMenu().MenuItems[0].MenuItems[0].PerformClick(), (wiz, testing, again) =>
                {
                    ListView systems = List(testing, "listView1");
                    if (again)
                    {
                        // The user chooses localhost while 127.0.0.1 is tested.
                        if (Field<bool>(testing, "running") && systems.Items[0].Selected)
                            systems.Items[1].Selected = true;
                        return;
                    }
                    // The first call moves to the testing page and posts the run.
                    Next(wiz);
                    Later(wiz, () =>
                    {
                        // The wizard is closed whether or not a step throws.
                        try
                        {
                            Click(testing, "xpButton1");
                            tests = Texts(List(testing, "listView2"));
                            icon = List(testing, "listView2").Items[0].ImageIndex;
                        }
                        finally
                        {
                            wiz.Close();
                        }
                    });
                });
                // Once the run ends, listView2 shows localhost's single test, marked with icon 3.
                Assert.Equal(new[] { "Processor/Missing" }, tests);
                Assert.Equal(3, icon);
                Assert.Equal("Processor/Integer Math", Rows("LocalResult.xml").Single().Split('|')[2]);
            }));
        }

        [Fact]
        public void CancelStopsTheRunningTestAndViewErrorsShowsWhy()
        {
            // Starts a run, cancels it from a later callback, then opens the error list and reads
            // its rows.
            WithData(() => Served(() =>
            {
                string[][] errors = null;
                int icon = -1;
                Stopwatch watch = new Stopwatch();
                InXMark(form => form.GetMainMenu().MenuItems[0].MenuItems[0].PerformClick(), (wiz, testing, again) =>
                {
                    ListView list = List(testing, "listView2");
                    if (again)
                    {
                        // Cancels with xpButton2 only once the test has made some progress and the
                        // button is enabled.
                        if (Field<ProgressBar>(testing, "progressBar2").Value > 0 && Field<XPButton>(testing, "xpButton2").Enabled)
                            Click(testing, "xpButton2");
                        return;
                    }
                    Next(wiz);
                    Later(wiz, () =>
                    {
                        // The stopwatch times the whole run; it must end within 4000 ms, which
                        // shows the cancel took effect.
                        watch.Start();
                        Click(testing, "xpButton1");
                        watch.Stop();
                        icon = list.Items[0].ImageIndex;
                        // Selects the cancelled test so that xpButton3 opens its errors, which
                        // other reads and closes.
                        list.Items[0].Selected = true;
                        Click(testing, "xpButton3");
                        wiz.Close();
                    });
                }, f =>
                {
                    // Each error row becomes the texts of all its subitems, from the first column
                    // on.
                    errors = List(f, "listView1").Items.Cast<ListViewItem>().Select(i => i.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text).ToArray()).ToArray();
                    f.Close();
                });
                Assert.Equal(3, icon);
                Assert.True(watch.ElapsedMilliseconds < 4000, watch.ElapsedMilliseconds + " ms");
                Assert.Single(errors);
                Assert.Equal(new[] { "Test cancelled by user.", "Processor/Integer Math" }, errors[0].Take(2));
                // The fifth column of the error row reads "No".
                Assert.Equal("No", errors[0][4]);
            }));
        }

        [Fact]
        public void IntegerMathRunsForTheDurationReportingProgressAndCancelEndsItEarly()
        {
            // Calls IntegerMath directly, with no wizard or service: a short run, then a long run
            // that is cancelled.
            IntegerMath test = new IntegerMath();
            Func<int, double> run = test.Run;
            Stopwatch watch = Stopwatch.StartNew();
            // Delegate BeginInvoke runs Run on a thread-pool thread while this thread polls
            // Progress and Status every 20 ms.
            IAsyncResult ar = run.BeginInvoke(1, null, null);
            int progress = 0;
            string status = null;
            while (!ar.IsCompleted)
            {
                progress = Math.Max(progress, test.Progress);
                // Keeps the first status seen that is not null; after the run ends, Status is null
                // again.
                status = status ?? test.Status;
                Thread.Sleep(20);
            }
            Assert.True(run.EndInvoke(ar) > 0);
            // Run(1) takes between one and three seconds.
            Assert.InRange(watch.ElapsedMilliseconds, 1000, 3000);
            Assert.InRange(progress, 50, 100);
            Assert.Equal("Running integer arithmetic...", status);
            Assert.Null(test.Status);
            // Run(10) is cancelled after 300 ms; it must finish within 2 s and return 0.
            ar = run.BeginInvoke(10, null, null);
            Thread.Sleep(300);
            test.Cancel();
            Assert.True(ar.AsyncWaitHandle.WaitOne(2000));
            Assert.Equal(0, run.EndInvoke(ar));
        }

        [Fact]
        public void SaveResultsGivesANewTestTheNextNegativeIdAndUpdatesAKnownOneInItsPlace()
        {
            // Calls SaveResults by reflection on a Testing whose list holds three results, two of
            // which already have rows in LocalResult.xml.
            WithData(() =>
            {
                AddRow("LocalResult.xml", -3, 1, "Processor/Known", 5.0, "ops", DateTime.Now);
                AddRow("LocalResult.xml", -7, 2, "Processor/Known", 9.0, "ops", DateTime.Now);
                AddRow("LocalResult.xml", -4, 1, "Processor/Failed", 6.0, "ops", DateTime.Now);
                Testing testing = new Testing();
                foreach (string name in new[] { "Processor/Known", "Processor/New", "Processor/Failed" })
                {
                    ListViewItem i = new ListViewItem(new[] { name, "ops/s" });
                    // A failed or cancelled test has 0 and keeps its stored result.
                    i.Tag = new TestAndResult { Result = name == "Processor/Failed" ? 0 : 42 };
                    List(testing, "listView2").Items.Add(i);
                }
                MethodInfo save = typeof(Testing).GetMethod("SaveResults", Private);
                save.Invoke(testing, new object[] { "127.0.0.1" });
                // Not this machine: nothing is saved.
                save.Invoke(testing, new object[] { "otherhost" });
                Assert.Equal(new[] { "-3|1|Processor/Known|42|ops/s", "-4|1|Processor/Failed|6|ops/s", "-7|2|Processor/Known|9|ops", "-8|1|Processor/New|42|ops/s" },
                    Rows("LocalResult.xml").Select(r => r.Substring(0, r.LastIndexOf('|'))).OrderBy(r => r));
                // The Testing is never shown, so it is disposed here.
                testing.Dispose();
            });
        }

        [Fact]
        public void IsValidNeedsACheckedSystemAndASelectedTestForEachCheckedOne()
        {
            WithData(() =>
            {
                Systems systems = new Systems();
                // Systems_Load fills the private sys and tests data sets from the copied data
                // files.
                typeof(Systems).GetMethod("Systems_Load", Private).Invoke(systems, new object[] { null, EventArgs.Empty });
                DataTable sys = Field<DataSet>(systems, "sys").Tables[0], tests = Field<DataSet>(systems, "tests").Tables[0];
                // The shipped data, one checked system with one selected test, is valid.
                Assert.True(systems.IsValid());
                sys.Rows.Add("otherhost", "", true);
                // A checked system with no tests at all makes the set invalid.
                Assert.False(systems.IsValid());
                tests.Rows.Add("otherhost", "Processor/Integer Math", false);
                Assert.False(systems.IsValid());
                // Rows[1] is the row added above, which follows the one shipped test; selecting it
                // makes the set valid.
                tests.Rows[1]["Selected"] = true;
                Assert.True(systems.IsValid());
                foreach (DataRow r in sys.Rows)
                    r["Checked"] = false;
                // With no system checked, the set is invalid.
                Assert.False(systems.IsValid());
                systems.Dispose();
            });
        }
    }
}
