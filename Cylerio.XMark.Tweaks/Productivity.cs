using System;
using System.IO;
using System.Text;
using Microsoft.Win32;
using System.ComponentModel;
using Cylerio;
using Cylerio.XMark;
using Cylerio.XMark.Plugins;
using System.Xml.Serialization;
using System.Xml.Schema;

namespace Cylerio.XMark.Tweaks
{	
	/// <summary>
	/// Plug-in for per-user shell settings plus one HKCR folder verb; it follows the same lifecycle
	/// as Network.
	/// </summary>
	public class Productivity : MarshalByRefObject, IPlugin, ITuneUp
	{
        /// <summary>
        /// An infinite remoting lease keeps the host's proxy valid.
        /// </summary>
        public override object InitializeLifetimeService()
        {            
            return null;
        }
        private PluginInfo plgInfo;						//	Plugin information chunk
		private TuneUpErrorCollection errors;			//	Error collection.
		private Config settings;						//	Configuration information for this tuneup			

		/// <summary>
		/// public Productivity( )
		/// <summary>
		/// Constructor for Productivity plugin. Initializes fields with default information.
		/// </summary>
		public Productivity()
		{						
			// Both fields are ready before the host calls anything.
			errors = new TuneUpErrorCollection();	//	initialize the error collection
			settings = new Config();			
		}

		/// <summary>
		/// string Name
		/// <summary>
		/// Name of the tune-up (not the plugin). Used for reporting purposes.		
		/// </summary>
		public string Name
		{
			get
			{ 
				return "Productivity";
			} // Name
		}

		/// <summary>
		/// string Category
		/// <summary>
		/// Category of this tune-up (not the plugin). Used for sorting and reporting purposes. Arbitrary.
		/// </summary>
		public string Category
		{
			get
			{ 
				return "Shell";
			} // Category
		}

		/// <summary>
		/// string Description
		/// <summary>
		/// Textual description of this tune-up (not the plugin)
		/// </summary>
		public string Description
		{
			get
			{ 
				return "Configures productivity-related settings.";
			} // Description
		}

		/// <summary>
		/// bool IsSupported
		/// <summary>
		/// Informs XMark if the plugin is supported in the current environment. Plugins that cannot run
		/// for some reason should set this to false.
		/// </summary>
		public bool IsSupported
		{
			get
			{
				return true;
			} // IsSupported
		}

		/// <summary>
		/// TuneUpErrorCollection TuneUpErrors
		/// <summary>
		/// This property holds a collection of TuneUpError objects that describe any error messages
		/// or other caveats the user should know about after the tune-up runs.
		/// </summary>
		public TuneUpErrorCollection TuneUpErrors
		{
			set
			{
				errors = value;
			} // TuneUpErrors (set)
			get
			{
				return errors;
			} // TuneUpErrors (get)
		}

		/// <summary>
		/// void SetBest(TuneUpBias bias)
		/// <summary>
		/// This method configures the tune-up to run the "best" configuration on the computer. The
		/// 'bias' argument is a TuneUpBias enumeration instance that indicates to the plugin whether
		/// in should bias its toward performance, to the safe side (what XMark would consider default), or
        /// toward performance to the detriment of stability.
		/// </summary>
		public void SetBest(TuneUpBias bias)
		{            
            // Every bias branch starts from SetDefaults, so earlier edits are discarded before the
            // bias-specific values are applied. An unrecognised bias changes nothing.
            if (bias == TuneUpBias.UserExperience)
            {
                this.SetDefaults();
                settings.CommandPromptForFolders = true;
                settings.MinimizeAnimations = false;
                // 150 ms for UserExperience, compared with 400 by default and 0 for Performance.
                settings.PopupMenuShowDelay = 150;
            }
            if (bias == TuneUpBias.Safe)
            {
                SetDefaults();
            }
            if(bias == TuneUpBias.Performance)
            {
                this.SetDefaults();
                settings.AutomaticallyCloseFrozenApplications = true;
                settings.CommandPromptForFolders = true;
                settings.MinimizeAnimations = false;
                settings.PopupMenuShowDelay = 0;
                settings.ShowOutlookExpressSplashScreen = false;
                settings.UseXPFriendlySearch = false;
            }
		} // SetBest

		/// <summary>
		/// object Configuration
		/// <summary>
		/// The Configuration property is an object containing custom configuration data for the plugin.
		/// Additional configuration options can be accessed from this object that are inaccessible by
		/// other means.
		/// </summary>
		public object Configuration
		{
			get
			{
				return settings;
			} // Configuration (get)
			set
			{
				// The cast throws if the host passes anything but a Productivity.Config.
				settings = (Productivity.Config) value;
			} // Configuration (set)
		}

		/// <summary>
		/// void PutOrDelValue
		/// <summary>
		/// Convenience function for setting or deleting a Registry value depending on whether or not
		/// it equals the default value.
		/// </summary>
		private void PutOrDelValue(RegistryKey key, string name, object val, object defVal)
		{
			// Writes the value only when it differs from the default and deletes it otherwise.
			// Both arguments must be the same boxed type for the comparison to match.
			if(!val.Equals(defVal))
			{
				key.SetValue(name, val);
			} 
			else
			{
				key.DeleteValue(name, false);
			} // else
		} // PutOrDelValue

		/// <summary>
		/// void Apply()
		/// <summary>
		/// Applies the configuration data to the current computer.
		/// </summary>
		public void Apply()
		{
			// Defaults are needed for the PutOrDelValue comparisons below.
			Productivity.Config def = new Productivity.Config();
			
			RegistryKey desktop = Registry.CurrentUser.OpenSubKey("Control Panel\\Desktop", true);
			// MenuShowDelay is always written as a string, even at its default of 400.
			desktop.SetValue("MenuShowDelay", settings.PopupMenuShowDelay.ToString());
			desktop.Close();

			RegistryKey outlook;
			// The Outlook Express key is found through the current identity. A missing Identities
			// key, Default User ID or target key throws, and only this setting is skipped.
			try
			{
				using(desktop = Registry.CurrentUser.OpenSubKey("Identities"))
					outlook = desktop.OpenSubKey(desktop.GetValue("Default User ID").ToString() + "\\Software\\Microsoft\\Outlook Express\\5.0", true);
				// The value is inverted: NoSplash "1" hides the splash screen. With the default of
				// true, "0" matches and the value is deleted.
				this.PutOrDelValue(outlook, "NoSplash", settings.ShowOutlookExpressSplashScreen ? "0" : "1", 
					def.ShowOutlookExpressSplashScreen ? "0" : "1");
				outlook.Close();
			} 
			catch(Exception) 
			{						
			} // catch

			desktop = Registry.CurrentUser.OpenSubKey("Control Panel\\Desktop\\WindowMetrics", true);
			// MinAnimate is always written, "1" for animations on and "0" for off.
			desktop.SetValue("MinAnimate", settings.MinimizeAnimations ? "1" : "0");
			desktop.Close();
			
			RegistryKey cmdDir;
			//	Command Prompt Here for Folders
			if(settings.CommandPromptForFolders)
			{
				// CreateSubKey opens the key if it exists, so running this again only rewrites the
				// same command.
				desktop = Registry.ClassesRoot.CreateSubKey("Directory\\Shell\\Command Prompt");
				if(Environment.OSVersion.Platform == PlatformID.Win32Windows)
				{
					cmdDir = desktop.CreateSubKey("Command");
					// The empty name sets the key's default value, which the shell runs as the
					// folder verb. %1 is the folder path, quoted so paths with spaces work, and /k
					// keeps the window open.
					cmdDir.SetValue("", "command.com /k cd \"%1\"");
					cmdDir.Close();
				} // if
				else
				{
					cmdDir = desktop.CreateSubKey("Command");
					cmdDir.SetValue("", "cmd.exe /k cd \"%1\"");
					cmdDir.Close();
				} // else
				desktop.Close();
			} 
			else
			{
				try
				{
					// DeleteSubKeyTree throws when the key is absent; the catch makes turning the
					// option off idempotent.
					Registry.ClassesRoot.DeleteSubKeyTree("Directory\\Shell\\Command Prompt");
				} 
				catch(Exception) 
				{						
				} // catch
			} // else
			
			//	Automatically close frozen applications
			desktop = Registry.CurrentUser.OpenSubKey("Control Panel\\Desktop", true);
			this.PutOrDelValue(desktop, "AutoEndTasks", settings.AutomaticallyCloseFrozenApplications ? "1" : "0", 
				def.AutomaticallyCloseFrozenApplications ? "1" : "0");
			desktop.Close();
			
			//	Windows 2000-Style Rich Wizard Search
			desktop = Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Explorer\\CabinetState", true);
			// The stored text is "yes" or "no". With the default of true, "yes" matches and the
			// value is deleted.
			this.PutOrDelValue(desktop, "Use Search Asst", settings.UseXPFriendlySearch ? "yes" : "no", 
				def.UseXPFriendlySearch ? "yes" : "no");
			desktop.Close();						
		} // Apply

		/// <summary>
		/// void Load()
		/// <summary>
		/// Loads the Config object with configuration information stored in the registry and elsewhere.
		/// </summary>
		public void Load()
		{
			// Starts from defaults; each check below moves a setting off its default only when the
			// registry shows a non-default value.
			settings = new Config();
			
			RegistryKey desktop = Registry.CurrentUser.OpenSubKey("Control Panel\\Desktop");
			if(desktop.GetValue("MenuShowDelay") != null)
			{
				// A non-numeric MenuShowDelay throws here, as does a negative one through the
				// setter; neither is caught.
				settings.PopupMenuShowDelay = int.Parse(desktop.GetValue("MenuShowDelay").ToString());
			} // if
			desktop.Close();
			
			RegistryKey outlook;
			try
			{
				using(desktop = Registry.CurrentUser.OpenSubKey("Identities"))
					outlook = desktop.OpenSubKey(desktop.GetValue("Default User ID").ToString() + "\\Software\\Microsoft\\Outlook Express\\5.0");
				// Only "1" hides the splash screen. A missing NoSplash throws inside the try and
				// keeps the default of true.
				if(outlook.GetValue("NoSplash").ToString().Equals("1"))
				{
					settings.ShowOutlookExpressSplashScreen = false;
				} // if
				outlook.Close();
			} 
			catch(Exception) 
			{						
			} // catch
			
			desktop = Registry.CurrentUser.OpenSubKey("Control Panel\\Desktop\\WindowMetrics");
			// The null test comes first, so the parse runs only when the value exists.
			if((desktop.GetValue("MinAnimate") != null) && (int.Parse(desktop.GetValue("MinAnimate").ToString()) == 0))
			{
				settings.MinimizeAnimations = false;
			} // if
			desktop.Close();
			
			//	View if command prompt exists in Directory shell
			try
			{
				// OpenSubKey returns null when the verb is absent. Close on null then throws, so
				// the flag is set only when the Command key exists.
				desktop = Registry.ClassesRoot.OpenSubKey("Directory\\Shell\\Command Prompt\\Command");	
				desktop.Close();
				settings.CommandPromptForFolders = true;
			} 
			catch(Exception) 
			{						
			} // catch
			
			//	Automatically close frozen applications
			desktop = Registry.CurrentUser.OpenSubKey("Control Panel\\Desktop");
			// Only exactly 1 reads as enabled.
			if((desktop.GetValue("AutoEndTasks") != null) && (int.Parse(desktop.GetValue("AutoEndTasks").ToString()) == 1))
			{
				settings.AutomaticallyCloseFrozenApplications = true;
			} // if
			desktop.Close();
			
			desktop = Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Explorer\\CabinetState");
			// The comparison is case-insensitive through ToLower; any value other than "no" keeps
			// the default of true.
			if((desktop.GetValue("Use Search Asst") != null) && (desktop.GetValue("Use Search Asst").ToString().ToLower().Equals("no")))
			{
				settings.UseXPFriendlySearch = false;
			} // if
			desktop.Close();			
		} // Load

		/// <summary>
		/// void SetDefaults()
		/// <summary>
		/// Initializes the Config object with default configuration values. Used by SetBest and in situations where
		/// the TuneUp should run with no modifications (namely, as a standard XMark TuneUp).
		/// </summary>
		public void SetDefaults()
		{
			// A new Config discards both the values and the ShouldSerialize flags.
			settings = new Config();			
		} // SetDefaults

		/// <summary>
		/// public class Config
		/// <summary>
		/// Configuration options object. This object can be obtained via the Configuration property
		/// of the plugin. PropertyGrid displays properties from this class when it is
		/// assigned to XMark.
		/// </summary>
		public class Config : MarshalByRefObject
		{
            /// <summary>
            /// XmlSerializer needs a public parameterless constructor.
            /// </summary>
            public Config()
            {
            } // Config

            /// <summary>
            /// public override object InitializeLifetimeService()
            /// <summary>
            /// Overrides the object lifetime defaults so this object lives forever.
            /// </summary>
            public override object InitializeLifetimeService()
            {
                return null;
            }
			
			/// <summary>
			/// 400 matches the DefaultValue attribute and the value SetDefaults restores.
			/// </summary>
			private int _popupmenushowdelay = 400;
			/// <summary>
			/// public int PopupMenuShowDelay
			/// <summary>
			/// Popup menu show delay in milliseconds. Adjust this to make popup menus show faster.
			/// </summary>
			[DefaultValueAttribute(400)]
			[DescriptionAttribute("For how many milliseconds you have to keep the mouse over a menu item for Windows to " +
				 "show the submenu. Set this to 0 for maximum productivity. 400 is the default value.")]
			[CategoryAttribute("Productivity Settings")]
			public int PopupMenuShowDelay
			{
				get
				{
					return _popupmenushowdelay;
				} // PopupMenuShowDelay (get)
				set
				{
					// Negative delays are rejected; 0 is allowed.
					if (value < 0) 
					{
						throw new ArgumentOutOfRangeException("PopupMenuShowDelay", value, "Value cannot be less than 0."); 
					} // if
					if(value != _popupmenushowdelay)
					{
						_popupmenushowdelay = value;
						shouldSerializePopupMenuShowDelay = true;
					} // if
				} // PopupMenuShowDelay (set)
			} // PopupMenuShowDelay	
			
			private bool _showoutlookexpresssplashscreen = true;
			/// <summary>
			/// public bool ShowOutlookExpressSplashScreen
			/// <summary>
			/// Shows the Outlook Express splash screen if set to true.
			/// </summary>
			[DefaultValueAttribute(true)]
			[DescriptionAttribute("Configures whether or not to show the Outlook Express splash screen. By default, the " +
				 "splash screen is shown.")]
			[CategoryAttribute("Productivity Settings")]
			public bool ShowOutlookExpressSplashScreen
			{
				get
				{
					return _showoutlookexpresssplashscreen;
				} // ShowOutlookExpressSplashScreen (get)
				set
				{
					if(value != _showoutlookexpresssplashscreen)
					{
						_showoutlookexpresssplashscreen = value;
						shouldSerializeShowOutlookExpressSplashScreen = true;
					} // if
				} // ShowOutlookExpressSplashScreen (set)
			} // ShowOutlookExpressSplashScreen
			
			private bool _minimizeanimations = true;
			/// <summary>
			/// public bool MinimizeAnimations
			/// <summary>
			/// Enables or disables animations when windows are minimized (or un-miniimzed).
			/// </summary>
			[DefaultValueAttribute(true)]
			[DescriptionAttribute("Should windows be animated as they are minimized or restored? By default, this is True.")]
			[CategoryAttribute("Productivity Settings")]
			public bool MinimizeAnimations
			{
				get
				{
					return _minimizeanimations;
				} // MinimizeAnimations (get)
				set
				{
					if(value != _minimizeanimations)
					{
						_minimizeanimations = value;
						shouldSerializeMinimizeAnimations = true;
					} // if
				} // MinimizeAnimations (set)
			} // MinimizeAnimations
			
			private bool _commandpromptforfolders = false;
			/// <summary>
			/// public bool CommandPromptForFolders
			/// <summary>
			/// Adds the "Command Prompt Here" option for folders' right-click menus.
			/// </summary>
			[DefaultValueAttribute(false)]
			[DescriptionAttribute("Set this to True to add a Command Prompt Here item to the right-click menu of folders " +
				 "that starts Command Prompt in that folder.")]
			[CategoryAttribute("Productivity Settings")]
			public bool CommandPromptForFolders
			{
				get
				{
					return _commandpromptforfolders;
				} // CommandPromptForFolders (get)
				set
				{
					if(value != _commandpromptforfolders)
					{
						_commandpromptforfolders = value;
						shouldSerializeCommandPromptForFolders = true;
					} // if
				} // CommandPromptForFolders (set)
			} // CommandPromptForFolders
			private bool _automaticallyclosefrozenapplications = false;
			/// <summary>
			/// public bool AutomaticallyCloseFrozenApplications
			/// <summary>
			/// Should frozen applications be automatically closed?
			/// </summary>
			[DefaultValueAttribute(false)]
			[DescriptionAttribute("When you close a frozen application, Windows will show you a message box. By setting " +
				 "this to True, frozen applications can be closed without the message box.")]
			[CategoryAttribute("Productivity Settings")]
			public bool AutomaticallyCloseFrozenApplications
			{
				get
				{
					return _automaticallyclosefrozenapplications;
				} // AutomaticallyCloseFrozenApplications (get)
				set
				{
					if(value != _automaticallyclosefrozenapplications)
					{
						_automaticallyclosefrozenapplications = value;
						shouldSerializeAutomaticallyCloseFrozenApplications = true;
					} // if
				} // AutomaticallyCloseFrozenApplications (set)
			} // AutomaticallyCloseFrozenApplications
			private bool _usexpfriendlysearch = true;
			[DefaultValueAttribute(true)]
			[DescriptionAttribute("Set this to False for a Windows 2000-style search which gets rid of the animated dog (search assistant) and " +
				 "gives you more options. Only available on Windows XP.")]
			[CategoryAttribute("Productivity Settings")]
			public bool UseXPFriendlySearch
			{
				get
				{
					return _usexpfriendlysearch;
				} // UseXPFriendlySearch (get)
				set
				{
					if(value != _usexpfriendlysearch)
					{
						_usexpfriendlysearch = value;
						shouldSerializeUseXPFriendlySearch = true;
					} // if
				} // UseXPFriendlySearch (set)
			} // UseXPFriendlySearch
			/// <summary>
			/// The XmlSerializer and PropertyGrid find these methods by the
			/// ShouldSerialize&lt;Property&gt; name pattern.
			/// </summary>
			private bool shouldSerializePopupMenuShowDelay = false;
			public bool ShouldSerializePopupMenuShowDelay()
			{
				return shouldSerializePopupMenuShowDelay;
			} // ShouldSerializePopupMenuShowDelay
			private bool shouldSerializeShowOutlookExpressSplashScreen = false;
			public bool ShouldSerializeShowOutlookExpressSplashScreen()
			{
				return shouldSerializeShowOutlookExpressSplashScreen;
			} // ShouldSerializeShowOutlookExpressSplashScreen
			private bool shouldSerializeMinimizeAnimations = false;
			public bool ShouldSerializeMinimizeAnimations()
			{
				return shouldSerializeMinimizeAnimations;
			} // ShouldSerializeMinimizeAnimations
			private bool shouldSerializeCommandPromptForFolders = false;
			public bool ShouldSerializeCommandPromptForFolders()
			{
				return shouldSerializeCommandPromptForFolders;
			} // ShouldSerializeCommandPromptForFolders
			private bool shouldSerializeAutomaticallyCloseFrozenApplications = false;
			public bool ShouldSerializeAutomaticallyCloseFrozenApplications()
			{
				return shouldSerializeAutomaticallyCloseFrozenApplications;
			} // ShouldSerializeAutomaticallyCloseFrozenApplications
			private bool shouldSerializeUseXPFriendlySearch = false;
			public bool ShouldSerializeUseXPFriendlySearch()
			{
				return shouldSerializeUseXPFriendlySearch;
			} // ShouldSerializeUseXPFriendlySearch
		} // Config

		/// <summary>
		/// void SerializeConfig(out string)
		/// <summary>
		/// Serializes the Config object in XML
		/// </summary>
		public void SerializeConfig(out string outStream)
		{
			// Keeps the out parameter assigned even if Serialize throws.
			outStream = "";
			StringBuilder sb = new StringBuilder();
			StringWriter wr = new StringWriter(sb);
			XmlSerializer serializer = new XmlSerializer(typeof(Productivity.Config));
			serializer.Serialize(wr, this.settings);
			sb = wr.GetStringBuilder();
			wr.Close();
			outStream = sb.ToString();
		} // SerializeConfig

		/// <summary>
		/// void DeserializeConfig(string)
		/// <summary>
		/// Deserializes an XML string into a Config object
		/// </summary>
		public void DeserializeConfig(string inStream)
		{
			StringReader sr = new StringReader(inStream);
			XmlSerializer deserializer = new XmlSerializer(typeof(Productivity.Config));
			// Elements present in the XML go through the setters, raising their flags again; a
			// negative PopupMenuShowDelay makes Deserialize throw.
			settings = (Productivity.Config)deserializer.Deserialize(sr);
			sr.Close();
		} // DeserializeConfig

		/// <summary>
		/// void SetPluginInfo(PluginInfo info)
		/// <summary>
		/// Sets the PluginInfo object containing plugin info.
		/// </summary>
		public void SetPluginInfo(PluginInfo info)
		{
			plgInfo = info;
		} // SetPluginInfo

		/// <summary>
		/// void GetPluginInfo(out PluginInfo info)
		/// <summary>
		/// Gets the PluginInfo object containing plugin info.
		/// </summary>
		public void GetPluginInfo(out PluginInfo info)
		{
			info = plgInfo;
		} // GetPluginInfo

		/// <summary>
		/// object Settings
		/// <summary>
		/// The Settings property is an object containing custom configuration data for the plugin.
		/// </summary>
		public object Settings
		{
			get
			{
				// Configuration data goes through Configuration instead of this member.
				return null;
			} // Settings (get)
			set
			{
			} // Settings (set)
		} // Settings

		public void SaveSettings()
		{
		} // SaveSettings

		public void LoadSettings()
		{
		} // LoadSettings
	} // Productivity
}
