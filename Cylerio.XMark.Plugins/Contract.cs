using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace Cylerio.XMark.Plugins
{
    /// <summary>
    /// What every plug-in that PluginManager loads implements.
    /// </summary>
    public interface IPlugin
    {
        object Settings { get; set; }
        void SaveSettings();
        void LoadSettings();
        void SetPluginInfo(PluginInfo info);
        void GetPluginInfo(out PluginInfo info);
    }

    /// <summary>
    /// A plug-in of the X-Mark window: Attach adds its links and menu items, Detach takes them away.
    /// </summary>
    public interface IUIPlugin : IPlugin
    {
        void Attach(IMainForm mainForm);
        void Detach();
    }

    /// <summary>
    /// A diagnostic test listed by the Diagnostics window; Run opens its own window.
    /// </summary>
    public interface IDiagTest : IPlugin
    {
        void Run();
        DiagTestInfo TestInfo { get; }
    }

    /// <summary>
    /// A performance test run by the Bmark wizard on a server; Run takes the duration and returns
    /// the result in Info.Unit.
    /// </summary>
    public interface ITest : IPlugin
    {
        TestInfo Info { get; }
        TestErrorCollection TestErrors { get; }
        int Progress { get; }
        string Status { get; }
        void Cancel();
        double Run(int duration);
    }

    /// <summary>
    /// One tweak of the System Tune-Up screen, whose Configuration the property grid edits.
    /// </summary>
    public interface ITuneUp
    {
        string Name { get; }
        string Category { get; }
        string Description { get; }
        bool IsSupported { get; }
        TuneUpErrorCollection TuneUpErrors { get; }
        object Configuration { get; }
        void SetBest(TuneUpBias bias);
        void Apply();
        void Load();
        void SetDefaults();
        void SerializeConfig(out string outStream);
        void DeserializeConfig(string inStream);
    }

    public interface ISysInfo
    {
        string DisplayName { get; }
        string Category { get; }
        string SubCategory { get; }
        string Description { get; }
        ISysInfoInstance[] Instances { get; }
        void LoadInstances();
    }

    public interface ISysInfoInstance
    {
        void LoadProperties();
        string GetPropertyValue(string property);
        string GetPropertyDescription(string property);
        string Descriptor { get; }
        string Description { get; }
        string[] Properties { get; }
    }

    /// <summary>
    /// The X-Mark main window as the plug-ins see it. GetTaskPaneGroup returns null past the last
    /// group of the task pane.
    /// </summary>
    public interface IMainForm
    {
        Form GetFormObject();
        void HandleException(Exception e, ErrorLevel level);
        TabControl GetTabControl();
        Control GetTaskPane(TabPage page);
        Control GetTaskPaneGroup(Control taskPane, int index);
        MainMenu GetMainMenu();
        GroupBox GetWizards();
        void Scale(Font font, Font baseFont);
        Settings GetXMarkSettings();
        void GetLicenseDetails(out int limit, out string key);
        object GetWebBrowserControl();
    }

    public enum ErrorLevel
    {
        Ignore,
        Notify,
        Error,
        Normal,
        Warning,
        Fatal
    }

    /// <summary>
    /// The three choices of Load Best Settings; the tweaks name them by what their SetBest does.
    /// </summary>
    public enum TuneUpBias
    {
        Quality,
        Speed,
        Both,
        UserVals = Quality,
        Best = Quality,
        Safe = Quality,
        Default = Quality,
        Minimal = Speed,
        Boost = Speed,
        Performance = Speed,
        LowPerformance = Speed,
        MagicVals = Both,
        Compromise = Both,
        UserExperience = Both,
        HighPerformance = Both
    }

    /// <summary>
    /// Handed to each plug-in by PluginManager; copied by value over remoting.
    /// </summary>
    [Serializable]
    public class PluginInfo
    {
        public string Name;
    }

    [Serializable]
    public struct DiagTestInfo
    {
        public string Category;
        public string Name;
        public string Description;
    }

    [Serializable]
    public struct TestInfo
    {
        public string Category;
        public string Name;
        public string Unit;
    }

    [Serializable]
    public class TestError
    {
        public string Message;
        public string TestPath;
        public string Fix;
        public DateTime When;
        public bool Critical;
    }

    /// <summary>
    /// A test's errors; stays on the test's side of remoting, so Add reaches the test itself.
    /// </summary>
    [Serializable]
    public class TestErrorCollection : MarshalByRefObject, IEnumerable
    {
        private ArrayList List = new ArrayList();

        public int Add(TestError item)
        {
            return List.Add(item);
        }

        public int Count => List.Count;

        public IEnumerator GetEnumerator()
        {
            return List.GetEnumerator();
        }
    }

    [Serializable]
    public class Preset
    {
    }

    [Serializable]
    public class Backup
    {
    }

    /// <summary>
    /// X-Mark's settings, as the main window loads them from Data\Settings.xml.
    /// </summary>
    [Serializable]
    public class Settings
    {
        public bool UseProxyServer { get; set; }
        public string ProxyHost { get; set; }
        public int ProxyPort { get; set; }
        public bool ShowServerPluginErrors { get; set; }
    }
}
