using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;
using System.Text;
using System.Xml.Serialization;
using Cylerio.XMark.Plugins;
using Cylerio.NETXP.Components;
using Microsoft.Win32;

namespace Cylerio.XMark.Tweaks
{
	/// <summary>
	/// Plugin for Auto-Run Drive Tweaks.
	/// </summary>
	public class AutoRun : MarshalByRefObject, IPlugin, ITuneUp
	{
		private PluginInfo plgInfo;
		TuneUpErrorCollection errors;
		private Config settings;


		/// <summary>
		/// Init.
		/// </summary>
		public AutoRun()
		{
			errors = new TuneUpErrorCollection();
			settings = new Config();
		}

		/// <summary>
		/// Returns null so the remoting process/domain/plugin will not timeout.
		/// </summary>
		/// <returns>null</returns>
		public override Object InitializeLifetimeService ()
		{
			return null;
		}

		#region IPlugin Members

		/// <summary>
		/// Returns "Auto-Run".
		/// </summary>
		public string Name
		{
			get{return "Auto-Run";}
		}

		/// <summary>
		/// Returns "Shell".
		/// </summary>
		public string Category
		{
			get{return "Shell";}
		}

		/// <summary>
		/// Returns "Configures drive autorun.";
		/// </summary>
		public string Description
		{
			get{return "Configures drive autorun.";}
		}

		/// <summary>
		/// Shouldn't differ based off of execution environment. Any OS with Registry supports this plugin.
		/// </summary>
		public bool IsSupported
		{
			get{return true;}
		}

		/// <summary>
		/// Get or set error collection.
		/// </summary>
		public TuneUpErrorCollection TuneUpErrors
		{
			get{return errors;}
			set{errors = value;}
		}

		/// <summary>
		/// Configures all settings to their preferred value.
		/// </summary>
		/// <param name="bias">The bias to apply (e.g. performance or security).</param>
		public void SetBest(TuneUpBias bias)
		{
			if(bias==TuneUpBias.UserVals)
				SetDefaults();
			// Both fresh presets start from SetDefaults, so DisableAutoRunForDrives is always
			// reset to None before the drive-type mask is chosen.
			if(bias==TuneUpBias.MagicVals)
			{
				SetDefaults();
				settings.DisableAutoRunForDriveTypes =
					NoDriveTypeAutoRun.Reserved;
			}
			if(bias==TuneUpBias.Minimal)
			{
				SetDefaults();
				// The Minimal bias turns off autorun for every drive type listed here, while
				// MagicVals sets only the Reserved bit.
				settings.DisableAutoRunForDriveTypes =
					NoDriveTypeAutoRun.Unknown |
					NoDriveTypeAutoRun.NoRoot |
					NoDriveTypeAutoRun.Removable |
					NoDriveTypeAutoRun.HardDrives |
					NoDriveTypeAutoRun.Network |
					NoDriveTypeAutoRun.CDROM |
					NoDriveTypeAutoRun.RAMDisk |
					NoDriveTypeAutoRun.Reserved;
			}
		}

		/// <summary>
		/// Gets or sets the configuration object.
		/// </summary>
		public Object Configuration
		{
			get
			{return settings;}
			set
			{ settings = (Config)value; }
		}

		/// <summary>
		/// Applies settings from the config object to the Registry.
		/// </summary>
		public void Apply()
		{
			// Open needed keys
			RegistryKey explorer = Registry.CurrentUser.CreateSubKey(
				@"Software\Microsoft\Windows\CurrentVersion\Policies\Explorer");
			Config defSettings = new Config();
			// DisableAutorunForDrives
			if(!defSettings.DisableAutoRunForDrives.Equals(settings.DisableAutoRunForDrives))
				explorer.SetValue("NoDriveAutoRun", (Int32)settings.DisableAutoRunForDrives);
			else
				explorer.DeleteValue("NoDriveAutoRun", false);
			// DisableAutoRunForDriveTypes
			if(!defSettings.DisableAutoRunForDriveTypes.Equals(settings.DisableAutoRunForDriveTypes))
			{
				// NT-based systems get the mask as a DWORD. Other platforms get a four-byte binary
				// value with the mask in the first byte. Only the low byte of the mask survives
				// the Byte cast there.
				if(Environment.OSVersion.Platform.Equals(PlatformID.Win32NT))
					explorer.SetValue("NoDriveTypeAutoRun",
						(Int32)settings.DisableAutoRunForDriveTypes);
				else
					explorer.SetValue("NoDriveTypeAutoRun", new byte[]{(Byte)settings.DisableAutoRunForDriveTypes, 0x00, 0x00, 0x00});
			}
			else
				explorer.DeleteValue("NoDriveTypeAutoRun", false);

			explorer.Close();
		}

		/// <summary>
		/// Loads settings from the Registry.
		/// </summary>
		public void Load()
		{
			RegistryKey explorer = Registry.CurrentUser.OpenSubKey(
				@"Software\Microsoft\Windows\CurrentVersion\Policies\Explorer");
			settings = new Config();
			// DisableAutoRunForDrives
			try
			{
				// The double cast requires the stored value to be an Int32. A missing value or a
				// binary one throws and leaves the default in place.
				settings.DisableAutoRunForDrives = (NoDriveAutoRun)(Int32)explorer.GetValue("NoDriveAutoRun");
			}catch(Exception){}
			// DisableAutoRunForDriveTypes
			try
			{
				if(Environment.OSVersion.Platform.Equals(PlatformID.Win32NT))
				{
					settings.DisableAutoRunForDriveTypes =
						(NoDriveTypeAutoRun)(Int32)explorer.GetValue("NoDriveTypeAutoRun");
				}
				else
				{
					// On platforms other than NT, only the first byte is read back, matching what
					// Apply writes.
					byte[] val = (byte[])explorer.GetValue("NoDriveTypeAutoRun");
					settings.DisableAutoRunForDriveTypes = (NoDriveTypeAutoRun)val[0];
				}
			}catch(Exception){}
			// Load opens the key read-only, and Apply opens it writable, creating it when missing.
			// If the key does not exist, OpenSubKey returns null and the defaults stay.
			if(explorer != null)
				explorer.Close();
		}

		/// <summary>
		/// Sets all settings to their default values.
		/// </summary>
		public void SetDefaults()
		{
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
		public Object Settings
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
		#endregion
		
		/// <summary>
		/// A class for holding auto-run settings.
		/// </summary>
		public class Config : MarshalByRefObject
		{
			/// <summary>
			/// Initializes a new instance of AutoRun.Config to default values.
			/// </summary>
			public Config()
			{}

			/// <summary>
			/// Returns null so the remoting process/domain/plugin will not timeout.
			/// </summary>
			/// <returns>null</returns>
			public override Object InitializeLifetimeService ()
			{
				return null;
			}

			private NoDriveAutoRun _disableautorunfordrives = NoDriveAutoRun.None;
			[DescriptionAttribute("Disables Auto-Run for the selected drives."),
			Editor(typeof(FlagsEditor), typeof(UITypeEditor)),
			CategoryAttribute("Auto-Run Configuration")]
			public NoDriveAutoRun DisableAutoRunForDrives
			{
				get{return _disableautorunfordrives;}
				set{if(value!=_disableautorunfordrives){_disableautorunfordrives=value; shouldSerializeDisableAutoRunForDrives=true;}}
			}

			/// <summary>
			/// This default is also the baseline in Apply: a mask equal to it removes the
			/// NoDriveTypeAutoRun value instead of writing it.
			/// </summary>
			private NoDriveTypeAutoRun _disableautorunfordrivetypes =
				NoDriveTypeAutoRun.Unknown |
				NoDriveTypeAutoRun.Removable |
				NoDriveTypeAutoRun.Network |
				NoDriveTypeAutoRun.Reserved;
			/// <summary>
			/// Unlike the Active Desktop settings, these properties carry no DefaultValue
			/// attribute. The property editor therefore never shows them as reset to a default.
			/// </summary>
			[DescriptionAttribute("Disables Auto-Run for the selected drive types."),
			Editor(typeof(FlagsEditor), typeof(UITypeEditor)),
			CategoryAttribute("Auto-Run Configuration")]
			public NoDriveTypeAutoRun DisableAutoRunForDriveTypes
			{
				get{return _disableautorunfordrivetypes;}
				// Enum values compare by their underlying bits, so reassigning the same flag
				// combination leaves the should-serialize flag unchanged.
				set{if(value!=_disableautorunfordrivetypes){_disableautorunfordrivetypes=value; shouldSerializeDisableAutoRunForDriveTypes=true;}}
			}
			
			#region Should-Serialize Switch Member Variables
			bool shouldSerializeDisableAutoRunForDrives=false;
			bool shouldSerializeDisableAutoRunForDriveTypes=false;
			#endregion
			#region Serializable?
			public bool ShouldSerializeDisableAutoRunForDrives()
			{ return shouldSerializeDisableAutoRunForDrives; }
			public bool ShouldSerializeDisableAutoRunForDriveTypes()
			{ return shouldSerializeDisableAutoRunForDriveTypes; }
			#endregion
		}

	}
}
