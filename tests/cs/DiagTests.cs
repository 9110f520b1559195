/*
 * Checks the Diag plug-in: through the main form's menu it opens a window that lists tests, shows
 * the chosen test's description and runs it, and it saves and loads its settings in
 * DiagSettings.xml.
 */
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Cylerio.XMark;
using Cylerio.XMark.Diag;
using Xunit;
using static CSTests.XMarkTests;

namespace CSTests
{
    public class DiagTests
    {
        [Fact]
        public void DiagnosticsListsTheTestsAndRunsTheChosenOne()
        {
            Layout();
            MainForm form = new MainForm();
            Diag diag = new Diag();
            diag.Attach(form);
            form.Show();
            string[] tests = null;
            string description = null;
            bool ran = false;
            List<string> said = Answering(f =>
            {
                // Answering reports every form; only the Diag window is handled, and other forms
                // are left alone.
                if (!(f is MainFrm)) return;
                ListBox list = Field<ListBox>(f, "listBox1");
                // A null tests marks the first call: the list is read, the second test selected
                // and its run posted, so AcceptButton is clicked after this callback returns.
                if (tests == null)
                {
                    tests = list.Items.Cast<string>().ToArray();
                    list.SelectedIndex = 1;
                    description = Field<Label>(f, "lblDescription").Text;
                    f.BeginInvoke(new MethodInvoker(() => { ((Button)f.AcceptButton).PerformClick(); ran = true; }));
                }
                else if (ran) f.Close();
            }, form.GetMainMenu().MenuItems[0].MenuItems[0].PerformClick);
            Assert.Equal(new[] { "Hard Drive / Seek Time", "Hard Drive / Transfer Rate" }, tests);
            Assert.Equal("This test allows you to optimize your hard drive for peak transfer rate.", description);
            // Running Transfer Rate raises exactly one message, this refusal text.
            Assert.Equal(new[] { "This test cannot run on Windows 98/Me. To run this test, upgrade to Windows 2000 or XP." }, said);
            diag.Detach();
            form.Dispose();
            // One never attached has nothing to free.
            new Diag().Dispose();
        }

        [Fact]
        public void DiagSettingsSaveToAndLoadFromDataDiagSettingsXml()
        {
            WithDataFile("DiagSettings.xml", path =>
            {
                Diag diag = new Diag();
                // SaveSettings writes default settings first, then settings with a duration set
                // from code.
                diag.SaveSettings();
                // An untouched duration is left out of the file.
                Assert.DoesNotContain("StressTestDuration", File.ReadAllText(path));
                DiagSettings settings = new DiagSettings();
                settings.StressTestDuration = 5;
                diag.Settings = settings;
                diag.SaveSettings();
                Diag other = new Diag();
                other.LoadSettings();
                Assert.Equal(5, ((DiagSettings)other.Settings).StressTestDuration);
                // A duration taken from a data row is saved too.
                DataTable table = new DataTable();
                table.Columns.Add("StressTestDuration", typeof(int));
                settings = new DiagSettings();
                // FromRow reads the duration from the column of the same name; table.Rows.Add(4)
                // returns the new row holding 4.
                settings.FromRow(table.Rows.Add(4));
                diag.Settings = settings;
                diag.SaveSettings();
                other.LoadSettings();
                Assert.Equal(4, ((DiagSettings)other.Settings).StressTestDuration);
                File.Delete(path);
                // Without the file, LoadSettings gives back settings whose duration is 1.
                other.LoadSettings();
                Assert.Equal(1, ((DiagSettings)other.Settings).StressTestDuration);
            });
        }
    }
}
