using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Xml.Serialization;
using Microsoft.Win32;
using Cylerio.XMark.Plugins;

namespace Cylerio.XMark.Tweaks
{
	/// <summary>
	/// Plugin for adjusting the active desktop settings.
	/// </summary>
	public class ActiveDesktop : MarshalByRefObject, IPlugin, ITuneUp
	{
		private PluginInfo plgInfo;
		private TuneUpErrorCollection errors;
		private Config settings;
		
		/// <summary>
		/// Initialize the plugin.
		/// </summary>
		public ActiveDesktop()
		{
			errors = new TuneUpErrorCollection();
			settings = new Config();
		}

		/// <summary>
		/// Returns null so the remoting will be endless.
		/// </summary>
		/// <returns></returns>
		public override object InitializeLifetimeService()
		{
			return null;
		}

		/// <summary>
		/// Returns "Active Desktop".
		/// </summary>
		public string Name
		{
			get { return "Active Desktop"; }
		}

		/// <summary>
		/// Returns "Shell".
		/// </summary>
		public string Category
		{
			get { return "Shell"; }
		}

		/// <summary>
		/// Returns "Configures the Active Desktop.".
		/// </summary>
		public string Description
		{
			get { return "Configures the Active Desktop."; }
		}

		/// <summary>
		/// Not supported on Windows 95 or Windows NT 4.0.
		/// </summary>
		public bool IsSupported
		{
			get
			{
				// Version 4.0 matches both Windows 95 and Windows NT 4.0, so only those report
				// unsupported. Any other release with minor version 0, such as 5.0, still passes
				// because its major version is above 4.
				if(Environment.OSVersion.Version.Minor==0 && Environment.OSVersion.Version.Major<=4)
					return false;
				return true;
			}
		}

		/// <summary>
		/// Gets or sets tuning errors.
		/// </summary>
		public TuneUpErrorCollection TuneUpErrors
		{
			get { return errors; }
			set { errors = value; }
		}

		/// <summary>
		/// Allows the plugin to be completely tuned up with one call.
		/// </summary>
		/// <param name="bias">The bias to use.</param>
		public void SetBest(TuneUpBias bias)
		{
			// Every bias resets to defaults, so the choice of bias makes no difference for this
			// plugin.
			if(bias==TuneUpBias.UserVals)
				SetDefaults();
			if(bias==TuneUpBias.MagicVals)
				SetDefaults();
			if(bias==TuneUpBias.Minimal)
				SetDefaults();
		}

		/// <summary>
		/// Gets or sets the configuration object.
		/// </summary>
		public object Configuration
		{
			get
			{return settings;}
			set
			{ settings = (Config)value; }
		}

		/// <summary>
		/// A value equal to its default is deleted rather than written, so the policy key holds
		/// only non-default entries. DeleteValue is called with false so a missing value does not
		/// throw. The comparison uses val.Equals, so val must not be null.
		/// </summary>
		private void PutOrDelValue(RegistryKey key, string name, object val, object defVal)
		{
			if(!val.Equals(defVal))
				key.SetValue(name, val);
			else
				key.DeleteValue(name, false);
		}
		
		/// <summary>
		/// Apply the settings to Windows.
		/// </summary>
		public void Apply()
		{
			// Open needed keys
			RegistryKey explorer = Registry.CurrentUser.CreateSubKey(
				@"Software\Microsoft\Windows\CurrentVersion\Policies\Explorer");
			// A fresh Config supplies the default of each setting, so the defaults are defined in
			// one place, the Config field initializers.
			Config defSettings = new Config();
			// ClassicShell
			PutOrDelValue(explorer, "ClassicShell", settings.ClassicShell?1:0,
				defSettings.ClassicShell?1:0);
			// ForceActiveDesktopOn
			PutOrDelValue(explorer, "ForceActiveDesktopOn", settings.ForceActiveDesktopOn?1:0,
				defSettings.ForceActiveDesktopOn?1:0);
			// NoActiveDesktop
			PutOrDelValue(explorer, "NoActiveDesktop", settings.NoActiveDesktop?1:0,
				defSettings.NoActiveDesktop?1:0);
			// NoActiveDesktopChanges
			PutOrDelValue(explorer, "NoActiveDesktopChanges", settings.NoActiveDesktopChanges?1:0,
				defSettings.NoActiveDesktopChanges?1:0);
			// NoViewContextMenu
			PutOrDelValue(explorer, "NoViewContextMenu", settings.NoViewContextMenu?1:0,
				defSettings.NoViewContextMenu?1:0);
			// Clean up
			explorer.Close();
		}

		/// <summary>
		/// Loads the settings from Windows.
		/// </summary>
		public void Load()
		{
			// Open needed keys
			RegistryKey explorer = Registry.CurrentUser.OpenSubKey(
				@"Software\Microsoft\Windows\CurrentVersion\Policies\Explorer");

			// Initialize class
			settings = new Config();

			// ClassicShell
			try
			{
				// Each read sits in its own try so a missing value, where the null result fails
				// the cast to int, or a value of another type leaves only that setting at its
				// default. Only the stored value 1 reads as true.
				settings.ClassicShell = (int)explorer.GetValue("ClassicShell")==1;
			}catch(Exception){}
			// ForceActiveDesktopOn
			try
			{
				settings.ForceActiveDesktopOn = (int)explorer.GetValue("ForceActiveDesktopOn")==1;
			}catch(Exception){}
			// NoActiveDesktop
			try
			{
				settings.NoActiveDesktop = (int)explorer.GetValue("NoActiveDesktop")==1;
			}catch(Exception){}
			// NoActiveDesktopChanges
			try
			{
				settings.NoActiveDesktopChanges = (int)explorer.GetValue("NoActiveDesktopChanges")==1;
			}catch(Exception){}
			// NoViewContextMenu
			try
			{
				settings.NoViewContextMenu = (int)explorer.GetValue("NoViewContextMenu")==1;
			}catch(Exception){}
			
			// Clean up
			if(explorer != null)
				explorer.Close();
		}

		/// <summary>
		/// Sets all settings to their default values.
		/// </summary>
		public void SetDefaults()
		{
			// Replacing the object also resets every should-serialize flag, so saved XML from a
			// fresh Config holds no elements.
			settings = new Config();
		}

		/// <summary>
		/// Serializes the settings object into an XML string including all plugin
		/// metadata so the object can be deserialized using DeserializeConfig().
		/// </summary>
		/// <param name="outStream">The resulting XML string.</param>
		public void SerializeConfig(out string outStream)
		{
			outStream = "";
			StringBuilder sb = new StringBuilder();
			StringWriter sw = new StringWriter(sb);
			XmlSerializer xs = new XmlSerializer(typeof(Config));
			xs.Serialize(sw, settings);
			// The StringWriter wrote into sb, so this returns the same builder.
			sb = sw.GetStringBuilder();
			sw.Close();
			outStream = sb.ToString();
		}

		/// <summary>
		/// Deserializes the XML passed in into the settings object.
		/// </summary>
		/// <param name="inStream">The XML serial data for the settings object (</param>
		public void DeserializeConfig(string inStream)
		{
			StringReader sr = new StringReader(inStream);
			XmlSerializer ds = new XmlSerializer(typeof(Config));
			// Elements missing from the XML keep the Config defaults, because the serializer
			// starts from a new Config and sets only the properties it finds.
			settings = (Config)ds.Deserialize(sr);
			sr.Close();
		}

		/// <summary>
		/// Sets the PluginInfo class for this plugin.
		/// </summary>
		/// <param name="info"></param>
		public void SetPluginInfo(PluginInfo info)
		{
			plgInfo = info;
		}

		/// <summary>
		/// Gets the PluginInfo class for this plugin.
		/// </summary>
		/// <param name="info"></param>
		public void GetPluginInfo(out PluginInfo info)
		{
			info = plgInfo;
		}
		
		/// <summary>
		/// Currently meainingless to this plugin.
		/// </summary>
		public object Settings
		{
			get { return null; }
			set { }
		}

		/// <summary>
		/// Saves the settings to the user configuration area.
		/// </summary>
		public void SaveSettings()
		{}

		/// <summary>
		/// Loads the settings from the user configuration area.
		/// </summary>
		public void LoadSettings()
		{}
		
		/// <summary>
		/// A class for holding active desktop settings.
		/// </summary>
		public class Config : MarshalByRefObject
		{
			/// <summary>
			/// Initializes a new instance of ActiveDesktop.Config to default values.
			/// </summary>
			public Config(){}

			/// <summary>
			/// Returns null so the remoting will be endless.
			/// </summary>
			/// <returns></returns>
			public override object InitializeLifetimeService()
			{
				return null;
			}

			private bool _forceactivedesktopon = false;
			[DefaultValue(false)]
			[Category("Active Desktop"), Description("Removes the ability to disable the active desktop.")]
			public bool ForceActiveDesktopOn
			{
				get{return _forceactivedesktopon;}
				// The flag is raised only when the value actually changes. It is never cleared
				// again, so setting the value back to false still serializes it.
				set{if(value!=_forceactivedesktopon){_forceactivedesktopon=value; shouldSerializeForceActiveDesktopOn=true;}}
			}
			private bool _noactivedesktop = false;
			[Category("Active Desktop"), DefaultValue(false), Description("Disables the Active Desktop.")]
			public bool NoActiveDesktop
			{
				get{return _noactivedesktop;}
				set{if(value!=_noactivedesktop){_noactivedesktop=value; shouldSerializeNoActiveDesktop=true;}}
			}

			private bool _noactivedesktopchanges = false;
			[Description("When set to True, denies the user the ability to make changes to the Active Desktop."), Category("Active Desktop"), DefaultValue(false)]
			public bool NoActiveDesktopChanges
			{
				get{return _noactivedesktopchanges;}
				set{if(value!=_noactivedesktopchanges){_noactivedesktopchanges=value; shouldSerializeNoActiveDesktopChanges=true;}}
			}

			private bool _classicshell = false;
			[DefaultValue(false), Category("Active Desktop"), Description("Disables all web features of the shell.")]
			public bool ClassicShell
			{
				get{return _classicshell;}
				set{if(value!=_classicshell){_classicshell=value; shouldSerializeClassicShell=true;}}
			}

			private bool _noviewcontextmenu = false;
			[DefaultValue(false), Category("Active Desktop"), Description("Denies the ability to right-click on the desktop.")]
			public bool NoViewContextMenu
			{
				get{return _noviewcontextmenu;}
				set{if(value!=_noviewcontextmenu){_noviewcontextmenu=value; shouldSerializeNoViewContextMenu=true;}}
			}

			#region Should-Serialize Switch Member Variables
			/// <summary>
			/// XmlSerializer calls the matching ShouldSerializeX method to decide whether a
			/// property is written. These flags therefore limit the XML to properties changed since
			/// construction.
			/// </summary>
			bool shouldSerializeForceActiveDesktopOn=false;
			bool shouldSerializeNoActiveDesktop=false;
			bool shouldSerializeNoActiveDesktopChanges=false;
			bool shouldSerializeClassicShell=false;
			bool shouldSerializeNoViewContextMenu=false;
			#endregion
			#region Serializable?
			public bool ShouldSerializeForceActiveDesktopOn()
			{ return shouldSerializeForceActiveDesktopOn; }
			public bool ShouldSerializeNoActiveDesktop()
			{ return shouldSerializeNoActiveDesktop; }
			public bool ShouldSerializeNoActiveDesktopChanges()
			{ return shouldSerializeNoActiveDesktopChanges; }
			public bool ShouldSerializeClassicShell()
			{ return shouldSerializeClassicShell; }
			public bool ShouldSerializeNoViewContextMenu()
			{ return shouldSerializeNoViewContextMenu; }
			#endregion
		}

	}
}
