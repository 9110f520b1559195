/*
 * Tests the X-Mark main window by running the real program on the test thread while a Windows
 * Forms timer, started by Answering, inspects or closes each visible window. Layout puts Diag's
 * assembly in both plug-in folders before the program starts. WithDataFile gives a test a Data
 * file that starts out missing and is removed afterwards. Private state is reached by reflection
 * through Field.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Cylerio.XMark;
using Cylerio.XMark.Diag;
using Cylerio.XMark.Plugins;
using Xunit;

namespace CSTests
{
    public class XMarkTests
    {
        /// <summary>
        /// Looks up a private instance field on the object's runtime type. A missing name makes
        /// GetField return null, so the lookup then throws NullReferenceException.
        /// </summary>
        internal static T Field<T>(object o, string name)
        {
            return (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
        }

        /// <summary>
        /// Runs job while a timer on this thread closes each message box, keeping its text, and
        /// hands every other visible window to answer at each tick.
        /// </summary>
        internal static List<string> Answering(Action<Form> answer, Action job)
        {
            List<string> said = new List<string>();
            // This is the Windows Forms timer, so it ticks only while job runs a message loop on
            // this thread, such as a modal message box or Application.Run.
            Timer t = new Timer();
            t.Interval = 50;
            t.Tick += delegate
            {
                // The visible forms are copied to a list first, because closing a form changes
                // Application.OpenForms while it is being walked.
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Visible).ToList())
                {
                    // A window counts as a message box when its type has a private msgbox_text
                    // field.
                    FieldInfo text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                    if (text != null) { said.Add((string)text.GetValue(f)); f.Close(); }
                    else answer(f);
                }
            };
            t.Start();
            // The timer is disposed even if job throws, so it cannot tick during later tests.
            try { job(); } finally { t.Dispose(); }
            return said;
        }

        /// <summary>
        /// The X-Mark folders below the tests' folder: Diag's assembly in Plugins\Client and in
        /// Plugins\Client\Diagnostic.
        /// </summary>
        internal static void Layout()
        {
            string diag = typeof(Diag).Assembly.Location;
            foreach (string dir in new[] { "Plugins/Client", "Plugins/Client/Diagnostic" })
            {
                string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dir);
                Directory.CreateDirectory(folder);
                // Overwriting lets the tests run again over copies left by an earlier run.
                File.Copy(diag, Path.Combine(folder, Path.GetFileName(diag)), true);
            }
        }

        /// <summary>
        /// A file of X-Mark's Data folder beside the program, here the test host's folder; run
        /// test with the file missing, then removes the file and the folder again when empty.
        /// </summary>
        internal static void WithDataFile(string name, Action<string> test)
        {
            string dir = Path.Combine(Application.StartupPath, "Data"), path = Path.Combine(dir, name);
            Directory.CreateDirectory(dir);
            // File.Delete does nothing on a missing file, so the test always starts with no file
            // at that path.
            File.Delete(path);
            try { test(path); }
            finally
            {
                File.Delete(path);
                // The Data folder is removed only when nothing else is left in it.
                if (Directory.GetFileSystemEntries(dir).Length == 0) Directory.Delete(dir);
            }
        }

        static string[] Texts(Control.ControlCollection controls)
        {
            // The control named title is left out, so only the link texts are compared.
            return controls.Cast<Control>().Where(c => c.Name != "title").Select(c => c.Text).ToArray();
        }

        static string[] Texts(Menu.MenuItemCollection items)
        {
            return items.Cast<MenuItem>().Select(m => m.Text).ToArray();
        }

        [Fact]
        public void XMarkStartsWithThePlugInsLinksAndMenuItems()
        {
            Layout();
            string[] links = null, menu = null;
            bool browserOnSecondTab = false;
            // The main window is read and closed at the first tick that finds it visible. Closing
            // it ends MainForm.Main and therefore the job.
            List<string> said = Answering(f =>
            {
                MainForm form = f as MainForm;
                if (form == null) return;
                links = Texts(form.GetTaskPaneGroup(form.GetTaskPane(form.GetTabControl().TabPages[0]), 0).Controls);
                menu = Texts(form.GetMainMenu().MenuItems[0].MenuItems);
                browserOnSecondTab = ((Control)form.GetWebBrowserControl()).Parent == form.GetTabControl().TabPages[1];
                form.Close();
            }, MainForm.Main);
            // An empty list means startup showed no message box.
            Assert.Empty(said);
            Assert.Equal(new[] { "Diagnostic Testing" }, links);
            Assert.Equal(new[] { "System &Diagnostics...", "-", "E&xit" }, menu);
            Assert.True(browserOnSecondTab);
        }

        [Fact]
        public void ClosingXMarkDetachesAndSavesEveryPlugIn()
        {
            Layout();
            // DiagSettings.xml starts missing, so the later Assert.Contains can only pass if
            // closing the window writes the file.
            WithDataFile("DiagSettings.xml", path =>
            {
                string[] links = null, menu = null;
                List<string> said = Answering(f =>
                {
                    MainForm form = f as MainForm;
                    if (form == null) return;
                    DiagSettings settings = new DiagSettings();
                    settings.StressTestDuration = 7;
                    // Every UI plug-in gets the same settings, with StressTestDuration set to 7,
                    // which the saved file must then contain.
                    foreach (IUIPlugin plugin in Field<PluginManager>(form, "plugins").Plugins.OfType<IUIPlugin>())
                        plugin.Settings = settings;
                    // Heard after the window's own handler.
                    form.Closed += delegate
                    {
                        links = Texts(form.GetTaskPaneGroup(form.GetTaskPane(form.GetTabControl().TabPages[0]), 0).Controls);
                        menu = Texts(form.GetMainMenu().MenuItems[0].MenuItems);
                    };
                    form.Close();
                }, MainForm.Main);
                Assert.Empty(said);
                // After closing, the plug-in links are gone and only the separator and Exit stay
                // in the first menu.
                Assert.Empty(links);
                Assert.Equal(new[] { "-", "E&xit" }, menu);
                Assert.Contains("<StressTestDuration>7</StressTestDuration>", File.ReadAllText(path));
            });
        }

        [Fact]
        public void SettingsComeFromDataSettingsXmlOrDefaults()
        {
            WithDataFile("Settings.xml", path =>
            {
                // With no Settings.xml, ShowServerPluginErrors keeps its default of false.
                Assert.False(new MainForm().GetXMarkSettings().ShowServerPluginErrors);
                File.WriteAllText(path, "<Settings><ShowServerPluginErrors>true</ShowServerPluginErrors><ProxyPort>8080</ProxyPort></Settings>");
                // Each MainForm reads the file when it is built, so a new window picks up the
                // values just written.
                Settings settings = new MainForm().GetXMarkSettings();
                Assert.True(settings.ShowServerPluginErrors);
                Assert.Equal(8080, settings.ProxyPort);
            });
        }

        [Fact]
        public void HandleExceptionShowsTheMessageUnlessIgnored()
        {
            MainForm form = new MainForm();
            // The answer ignores every window that is not a message box. The form itself is never
            // shown, so the timer passes it over.
            List<string> said = Answering(f => { }, () =>
            {
                form.HandleException(new Exception("quiet"), ErrorLevel.Ignore);
                form.HandleException(new Exception("loud"), ErrorLevel.Warning);
                form.HandleException(new Exception("note"), ErrorLevel.Notify);
            });
            // Only the Warning and Notify calls showed a box with the exception's message; the
            // Ignore call showed nothing.
            Assert.Equal(new[] { "loud", "note" }, said);
            form.Dispose();
        }

        [Fact]
        public void ScaleRescalesTheWindowOnlyWhenTheFontsDiffer()
        {
            MainForm form = new MainForm();
            GroupBox wizards = form.GetWizards();
            Size size = wizards.Size;
            // With equal fonts the sizes must stay the same.
            form.Scale(form.Font, Control.DefaultFont);
            Assert.Equal(size, wizards.Size);
            // Doubling the point size doubles both sides of the group box: for example, 200 by 100
            // becomes 400 by 200.
            form.Scale(new Font(form.Font.FontFamily, form.Font.SizeInPoints * 2), Control.DefaultFont);
            Assert.Equal(new Size(size.Width * 2, size.Height * 2), wizards.Size);
            form.Dispose();
        }
    }
}
