using System;
using System.Collections;
using System.IO;
using System.Reflection;

namespace Cylerio.XMark.Plugins
{
    /// <summary>
    /// Loads the plug-ins of one folder below the program's folder. The service publishes it over
    /// remoting, so its lease never ends.
    /// </summary>
    public class PluginManager : MarshalByRefObject
    {
        private ArrayList plugins = new ArrayList();

        public ArrayList Plugins => plugins;

        public override object InitializeLifetimeService()
        {
            return null;
        }

        public void Initialize()
        {
            plugins = new ArrayList();
        }

        /// <summary>
        /// Creates every public IPlugin class of every DLL in the folder and hands it its
        /// PluginInfo. A DLL that fails to load, or whose class fails, is left there; with
        /// showErrors the failures are thrown together once the rest are loaded, for the caller
        /// to show.
        /// </summary>
        public void LoadPlugins(string relativeFolder, bool showErrors)
        {
            string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, relativeFolder.Replace('\\', Path.DirectorySeparatorChar));
            string errors = "";
            foreach (string file in Directory.GetFiles(folder, "*.dll"))
            {
                try
                {
                    foreach (Type type in Assembly.LoadFrom(file).GetExportedTypes())
                    {
                        if (type.IsClass && !type.IsAbstract && typeof(IPlugin).IsAssignableFrom(type))
                        {
                            IPlugin plugin = (IPlugin)Activator.CreateInstance(type);
                            PluginInfo info = new PluginInfo();
                            info.Name = type.Name;
                            plugin.SetPluginInfo(info);
                            plugins.Add(plugin);
                        }
                    }
                }
                catch (Exception e)
                {
                    errors += Path.GetFileName(file) + ": " + e.Message + Environment.NewLine;
                }
            }
            if (showErrors && errors.Length > 0)
            {
                throw new Exception(errors);
            }
        }

        public void FreePlugins()
        {
            foreach (object plugin in plugins)
            {
                if (plugin is IDisposable)
                {
                    ((IDisposable)plugin).Dispose();
                }
            }
            plugins.Clear();
        }
    }
}
