using System;
using System.Drawing.Design;
using System.IO;
using System.Text;
using Microsoft.Win32;
using System.ComponentModel;
using Cylerio;
using Cylerio.XMark;
using Cylerio.XMark.Plugins;
using System.Xml.Serialization;
using System.Xml.Schema;
using Cylerio.NETXP.Components;

namespace Cylerio.XMark.Tweaks
{	
	/// <summary>
	/// Plug-in that reads and writes the TCP/IP registry values under HKLM, with one branch for
	/// Win32Windows platforms and one for all others.
	/// </summary>
	public class Network : MarshalByRefObject, IPlugin, ITuneUp
	{
        /// <summary>
        /// Returning null gives this remoted object an infinite lease, so the host's proxy to it
        /// never expires between calls.
        /// </summary>
        public override object InitializeLifetimeService()
        {            
            return null;
        }
		private PluginInfo plgInfo;						//	Plugin information chunk
		private TuneUpErrorCollection errors;			//	Error collection.
		private Config settings;						//	Configuration information for this tuneup			

		/// <summary>
		/// public Network( )
		/// <summary>
		/// Constructor for Network plugin. Initializes fields with default information.
		/// </summary>
		public Network()
		{						
			// Both fields are ready before the host calls anything, so Configuration and
			// TuneUpErrors never return null on a fresh instance.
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
				return "Internet and Network";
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
				return "System";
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
				return "Configures the network and Internet for maximum throughput.";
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
            // Only the Safe bias changes anything here; every other bias leaves the current
            // settings as they are.
            if (bias == TuneUpBias.Safe)
            {
                this.SetDefaults();
            } // if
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
				// The cast throws InvalidCastException if the host passes anything but a
				// Network.Config.
				settings = (Network.Config) value;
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
			// Writes the value only when it differs from the default and otherwise deletes it, so
			// choosing a default removes the value from the registry. Both arguments must be the
			// same boxed type (both strings or both ints), or Equals is never true and the default
			// is written.
			if(!val.Equals(defVal))
			{
				key.SetValue(name, val);
			} 
			else
			{
				// Passing false lets the delete succeed quietly when the value is already absent.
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
			//	TCP/IP settings
			Config def = new Config();
			RegistryKey k;

			// This branch writes every value as a string; the other branch passes ints, which
			// SetValue stores as DWORDs.
			if(Environment.OSVersion.Platform.Equals(PlatformID.Win32Windows))
			{
				// OpenSubKey returns null if the key is missing, and nothing in Apply catches the
				// resulting exception.
				k = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\VxD\\MSTCP", true);
				
				this.PutOrDelValue(k, "DefaultRcvWindow", settings.ReceiveWindowSize.ToString(), 
					def.ReceiveWindowSize.ToString());
				this.PutOrDelValue(k, "DefaultTTL", settings.TimeToLiveHops.ToString(), 
					def.TimeToLiveHops.ToString());
				this.PutOrDelValue(k, "PMTUDiscovery", settings.PathMTUDiscovery ? "1" : "0", 
					def.PathMTUDiscovery ? "1" : "0");
				this.PutOrDelValue(k, "PMTUBlackHoleDetect", settings.PathMTUBlackHoleDetect ? "1" : "0", 
					def.PathMTUBlackHoleDetect ? "1" : "0");				
				this.PutOrDelValue(k, "SackOpts", settings.SelectiveAcks ? "1" : "0", 
					def.SelectiveAcks ? "1" : "0");
				this.PutOrDelValue(k, "Tcp1323Opts", ((int)settings.Tcp1323Opts).ToString(), 
					((int)def.Tcp1323Opts).ToString());
				this.PutOrDelValue(k, "MaxDupAcks", settings.MaxDuplicateAcks.ToString(), 
					def.MaxDuplicateAcks.ToString());				
				k.Close();
				
				k = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\Class\\NetTrans", true);
				this.PutOrDelValue(k, "MaxMTU", settings.MaximumTransmissionUnit.ToString(), 
					def.MaximumTransmissionUnit.ToString());
				// MSS is derived as MTU minus 40, for example an MTU of 1500 gives 1460. With an
				// MTU of 0 both sides are -40, so the value is deleted along with MaxMTU.
				this.PutOrDelValue(k, "MaxMSS", (settings.MaximumTransmissionUnit - 40).ToString(), 
					(def.MaximumTransmissionUnit - 40).ToString());
				k.Close();
			} // if
			else
			{
				// Ints are passed unconverted here, so the values land as DWORDs.
				k = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\Tcpip\\Parameters", true);
				this.PutOrDelValue(k, "TcpWindowSize", settings.ReceiveWindowSize, def.ReceiveWindowSize);
				this.PutOrDelValue(k, "DefaultTTL", settings.TimeToLiveHops, def.TimeToLiveHops);
				this.PutOrDelValue(k, "EnablePMTUDiscovery", settings.PathMTUDiscovery ? 1 : 0, 
					def.PathMTUDiscovery ? 1 : 0);
				this.PutOrDelValue(k, "EnablePMTUBHDetect", settings.PathMTUBlackHoleDetect ? 1 : 0, 
					def.PathMTUBlackHoleDetect ? 1 : 0);
				this.PutOrDelValue(k, "SackOpts", settings.SelectiveAcks ? 1 : 0, 
					def.SelectiveAcks ? 1 : 0);
				this.PutOrDelValue(k, "Tcp1323Opts", (int)settings.Tcp1323Opts, (int)def.Tcp1323Opts);
				this.PutOrDelValue(k, "TcpMaxDupAcks", settings.MaxDuplicateAcks, def.MaxDuplicateAcks);
				k.Close();
				// MTU is written as a string under Interfaces, unlike the DWORDs written under
				// Parameters above.
				k = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\Tcpip\\Parameters\\Interfaces", true);
				this.PutOrDelValue(k, "MTU", settings.MaximumTransmissionUnit.ToString(), 
					def.MaximumTransmissionUnit.ToString());
				k.Close();
			} // else
		} // Apply

		/// <summary>
		/// void Load()
		/// <summary>
		/// Loads the Config object with configuration information stored in the registry and elsewhere.
		/// </summary>
		public void Load()
		{
			// Starts from defaults, so any value that is missing or unreadable below keeps its
			// default.
			settings = new Config();
			if(Environment.OSVersion.Platform.Equals(PlatformID.Win32Windows))
			{
				// The outer catch covers a missing key: OpenSubKey returns null and the first use
				// of it throws.
				try
				{
					RegistryKey network = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\VxD\\MSTCP");
					// Each value has its own try, so one missing or malformed value (GetValue
					// returns null, ToString throws) leaves only that setting at its default. A
					// value the setter rejects, such as MaxDupAcks above 10, is dropped the same
					// way.
					try
					{
						settings.ReceiveWindowSize = int.Parse(network.GetValue("DefaultRcvWindow").ToString());
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						settings.TimeToLiveHops = int.Parse(network.GetValue("DefaultTTL").ToString());
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						// Only exactly 1 reads as true; any other number reads as false.
						settings.PathMTUDiscovery = (int.Parse(network.GetValue("PMTUDiscovery").ToString()) == 1);
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						settings.PathMTUBlackHoleDetect = (int.Parse(network.GetValue("PMTUBlackHoleDetect").ToString()) == 1);
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						settings.SelectiveAcks = (int.Parse(network.GetValue("SackOpts").ToString()) == 1);
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						// The cast accepts any integer, even one outside the defined Tcp1323
						// members.
						settings.Tcp1323Opts = (Tcp1323)int.Parse(network.GetValue("Tcp1323Opts").ToString());
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						settings.MaxDuplicateAcks = int.Parse(network.GetValue("MaxDupAcks").ToString());
					} 
					catch(Exception) 
					{						
					} // catch
					network.Close();
					// MaxMSS is never read back; Apply derives it from the MTU.
					try
					{
						network = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\Class\\NetTrans");
						settings.MaximumTransmissionUnit = int.Parse(network.GetValue("MaxMTU", 0).ToString());
						network.Close();
					} 
					catch(Exception) 
					{						
					} // catch
				} 
				catch(Exception) 
				{						
				} // catch
			} // if
			else
			{
				// The values are read in a different order from the Win32Windows branch, but each
				// one is still independent of the others.
				try
				{
					RegistryKey network = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\Tcpip\\Parameters");
					try
					{
						settings.ReceiveWindowSize = int.Parse(network.GetValue("TcpWindowSize").ToString());
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						settings.TimeToLiveHops = int.Parse(network.GetValue("DefaultTTL").ToString());
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						settings.Tcp1323Opts = (Tcp1323)int.Parse(network.GetValue("Tcp1323Opts").ToString());
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						settings.MaxDuplicateAcks = int.Parse(network.GetValue("TcpMaxDupAcks").ToString());
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						settings.PathMTUBlackHoleDetect = (int.Parse(network.GetValue("EnablePMTUBHDetect").ToString()) == 1);
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						settings.PathMTUDiscovery = (int.Parse(network.GetValue("EnablePMTUDiscovery").ToString()) == 1);
					} 
					catch(Exception) 
					{						
					} // catch
					try
					{
						settings.SelectiveAcks = (int.Parse(network.GetValue("SackOpts").ToString()) == 1);
					} 
					catch(Exception) 
					{						
					} // catch
					network.Close();
					// This open sits outside the inner try, so a missing Interfaces key skips only
					// the MTU and the remaining Close.
					network = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\Tcpip\\Parameters\\Interfaces");
					try
					{
						settings.MaximumTransmissionUnit = int.Parse(network.GetValue("MTU").ToString());
					} 
					catch(Exception) 
					{						
					} // catch
					network.Close();				
				} 
				catch(Exception) 
				{						
				} // catch
			} // else
		} // Load

		/// <summary>
		/// void SetDefaults()
		/// <summary>
		/// Initializes the Config object with default configuration values. Used by SetBest and in situations where
		/// the TuneUp should run with no modifications (namely, as a standard XMark TuneUp).
		/// </summary>
		public void SetDefaults()
		{
			// Replacing the object discards both the values and the ShouldSerialize flags.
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
            /// public override object InitializeLifetimeService()
            /// <summary>
            /// Overrides the object lifetime defaults so this object lives forever.
            /// </summary>
            public override object InitializeLifetimeService()
            {
                // Infinite remoting lease, as on the plug-in itself.
                return null;
            }
			/// <summary>
			/// 0 is the default and means "leave Windows' own setting" to Apply, which deletes the
			/// value.
			/// </summary>
			private int _maximumtransmissionunit = 0;
			/// <summary>
			/// public int MaximumTransmissionUnit
			/// <summary>
			/// The maximum transmission unit (MTU) is the unit of data sent via the Internet or network at a time.
			/// In other words, it determines the segment size of the data sent over the network or Internet.
			/// </summary>
			[DescriptionAttribute("This is the maximum transmission unit (MTU) for the Internet. Dial-up connections typically use a value " +
				 "of 576 while broadband uses 1500. To determine your MTU, go to the Home tab page, and click Diagnostic Testing from the " +
				 "task pane. Browse to Internet, choose Optimal MTU, and click Run Test. Set this value to 0 to use the default Windows " +
				 "settings.")]
			[DefaultValueAttribute(0)]
			[CategoryAttribute("Internet and Network Settings")]
			public int MaximumTransmissionUnit
			{
				get
				{
					return _maximumtransmissionunit;
				} // MaximumTransmissionUnit (get)
				set
				{
					// Negative values are rejected; zero means the default.
					if (value < 0) 
					{
						throw new ArgumentOutOfRangeException("MaximumTransmissionUnit", value, "Value cannot be less than 0."); 
					} // if
					// Assigning the current value leaves the serialization flag untouched.
					if(value != _maximumtransmissionunit)
					{
						_maximumtransmissionunit = value;
						shouldSerializeMaximumTransmissionUnit = true;
					} // if
				} // MaximumTransmissionUnit (set)
			} // MaximumTransmissionUnit
			
			/// <summary>
			/// RWIN; the description requires a multiple of MTU minus 40, but the setter checks
			/// only for negatives. For example, MTU 1500 gives 1460, 2920 and so on.
			/// </summary>
			private int _receivewindowsize= 0;
			/// <summary>
			/// public int ReceiveWindowSize
			/// <summary>
			/// The window size determines how many bytes should be sent until the 
			/// sender stops and waits for an acknowledgement of data before sending 
			/// more data to the computer. This size has to be a multiple of the MSS (maximum segment size) 
			/// which is equal to MTU - 40. Thus, if your MTU is 1500, your MSS is 1460, so RWIN can be 1460, 2920, e
			/// tc. RWINs of 4288 and 6432 are recommended for dial-up connections. RWINs of 46720 to 186880 
			/// are recommended for broadband connections. If you set an RWIN larger than 65,535 you must also 
			/// enable SelectiveAcks and set the Tcp1323Opts to Window Scaling or both Window Scaling and 
			/// Timestamps.
			/// </summary>
			[DescriptionAttribute("This is the size of the receive window (RWIN). This size has to be a multiple of the MSS (maximum segment size) " +
				 "which is equal to MTU - 40. Thus, if your MTU is 1500, your MSS is 1460, so RWIN can be 1460, 2920, etc. RWINs of 4288 " +
				 "and 6432 are recommended for dial-up connections. RWINs of 46720 to 186880 are recommended for broadband connections. " +
				 "If you set an RWIN larger than 65,535 you must also enable SelectiveAcks and set the Tcp1323Opts to Window Scaling or both " +
				 "Window Scaling and Timestamps. Set this to 0 for default settings.")]
			[CategoryAttribute("Internet and Network Settings")]
			[DefaultValueAttribute(0)]
			public int ReceiveWindowSize
			{
				get
				{
					return _receivewindowsize;
				} // ReceiveWindowSize (get)
				set
				{
					if (value < 0) 
					{
						throw new ArgumentOutOfRangeException("ReceiveWindowSize", value, "Value cannot be less than 0."); 
					} // if
					if(value != _receivewindowsize)
					{
						_receivewindowsize = value;
						shouldSerializeReceiveWindowSize = true;
					} // if
				} // ReceiveWindowSize (set)
			} //ReceiveWindowSize
			
			private int _timetolivehops = 0;
			/// <summary>
			/// public int TimeToLiveHops
			/// <summary>
			/// The maximum number of intermediate sites to contact when browsing the Internet.
			/// </summary>
			[DescriptionAttribute("This is the maximum number of intermediate sites when contacting a website. This is usually set to 64 or 128. " +
				 "Set this to 0 for default settings.")]
			[CategoryAttribute("Internet and Network Settings")]
			[DefaultValueAttribute(0)]
			[TypeConverterAttribute(typeof(MemoryMgmt.ChunkSizeStandardValuesConverter))]
			public int TimeToLiveHops
			{
				get
				{
					return _timetolivehops;
				} // TimeToLiveHops (get)
				// Unlike the other integer settings, this setter has no range check.
				set
				{
					if(value != _timetolivehops)
					{
						_timetolivehops = value;
						shouldSerializeTimeToLiveHops = true;
					} // if
				} // TimeToLiveHops (set)
			} // TimeToLiveHops
			
			private int _maxduplicateacks = 0;
			/// <summary>
			/// public int MaxDuplicateAcks
			/// <summary>
			/// The maximum number of duplicate acknowledgements a packet should receive.
			/// </summary>
			[DescriptionAttribute("This indicates how many duplicate acknowledgements of a packet should be allowed. " +
				 "Set this to 2 or 3 for best performance. Set it to 0 for default settings.")]
			[CategoryAttribute("Internet and Network Settings")]
			[DefaultValueAttribute(0)]
			public int MaxDuplicateAcks
			{
				get
				{
					return _maxduplicateacks;
				} // MaxDuplicateAcks (get)
				set
				{
					if (value < 0) 
					{
						throw new ArgumentOutOfRangeException("MaxDuplicateAcks", value, "Value cannot be less than 0."); 
					} // if
					// The accepted range is 0 to 10 inclusive.
					if(value > 10)
					{
						throw new ArgumentOutOfRangeException("MaxDuplicateAcks", value, 
							"Value should not be more than 10.");
					} // if
					if(value != _maxduplicateacks)
					{
						_maxduplicateacks = value;
						shouldSerializeMaxDuplicateAcks = true;
					} // if
				} // MaxDuplicateAcks (set)
			} // MaxDuplicateAcks			
			
			/// <summary>
			/// Stored in the registry as its integer value; Disabled is the default and causes
			/// deletion in Apply.
			/// </summary>
			private Tcp1323 _tcp1323opts = Tcp1323.Disabled;
			/// <summary>
			/// public Tcp1323 Tcp1323Opts
			/// <summary>
			/// Combination of one of the predefined RFC1323-specified TCP options. Required to allow
			/// large receive windows
			/// </summary>
			[DescriptionAttribute("RFC 1323 options allowing an RWIN of more than 65,535. Set it to Window Scaling or both Window Scaling and " +
				 "Timestamps to allow an RWIN of over 65,535. Set it to Disabled for default settings.")]
			[CategoryAttribute("Internet and Network Settings")]
			[EditorAttribute(typeof(FlagsEditor), typeof(UITypeEditor))]
			[DefaultValueAttribute(Tcp1323.Disabled)]
			public Tcp1323 Tcp1323Opts
			{
				get
				{
					return _tcp1323opts;
				} // Tcp1323Opts (get)
				set
				{
					if(value != _tcp1323opts)
					{
						_tcp1323opts = value;
						shouldSerializeTcp1323Opts = true;
					} // if
				} // Tcp1323Opts (set)
			} // Tcp1323Opts
			
			private bool _selectiveacks = false;
			/// <summary>
			/// public bool SelectiveAcks
			/// <summary>
			/// When true, selective acknowledgments of packets are 
			/// allowed.
			/// </summary>
			[DescriptionAttribute("This specifies whether or not to allow selective acknowledgement of packets. Set this to True " +
				 "for best performance. Set to False for default settings.")]
			[CategoryAttribute("Internet and Network Settings")]
			[DefaultValueAttribute(false)]
			public bool SelectiveAcks
			{
				get
				{
					return _selectiveacks;
				} // SelectiveAcks (get)
				set
				{
					if(value != _selectiveacks)
					{
						_selectiveacks = value;
						shouldSerializeSelectiveAcks = true;
					} // if
				} // SelectiveAcks (set)
			} // SelectiveAcks
			
			private bool _pathmtublackholedetect = false;
			/// <summary>
			/// public bool PathMTUBlackHoleDetect
			/// <summary>
			/// When true, detection of path MTU black hole sites is enabled. Slows down the Internet.
			/// </summary>
			[DescriptionAttribute("Should black hole routers be detected? This setting usually just slows down your Internet connection, so " +
				 "leave it set to False.")]
			[CategoryAttribute("Internet and Network Settings")]
			[DefaultValueAttribute(false)]
			public bool PathMTUBlackHoleDetect
			{
				get
				{
					return _pathmtublackholedetect;
				} // PathMTUBlackHoleDetect (get)
				set
				{
					if(value != _pathmtublackholedetect)
					{
						_pathmtublackholedetect = value;
						shouldSerializePathMTUBlackHoleDetect = true;
					} // if
				} // PathMTUBlackHoleDetect (set)
			} // PathMTUBlackHoleDetect
			
			/// <summary>
			/// This is the only Network setting whose default is true, so Apply deletes the value
			/// when it is true and writes 0 when it is false.
			/// </summary>
			private bool _pathmtudiscovery = true;
			/// <summary>
			/// public bool PathMTUDiscovery
			/// <summary>
			/// When true, the path MTU discovery algorithm is enabled. Improves Internet and network throughput.
			/// </summary>
			[DescriptionAttribute("Should the path-MTU be detected automatically? This allows more efficient communication " +
				 "with servers and should be kept True.")]
			[CategoryAttribute("Internet and Network Settings")]
			[DefaultValueAttribute(true)]
			public bool PathMTUDiscovery
			{
				get
				{
					return _pathmtudiscovery;
				} // PathMTUDiscovery (get)
				set
				{
					if(value != _pathmtudiscovery)
					{
						_pathmtudiscovery = value;
						shouldSerializePathMTUDiscovery = true;
					} // if
				} // PathMTUDiscovery (set)
			} // PathMTUDiscovery
			
			/// <summary>
			/// XmlSerializer and the PropertyGrid find the methods below by the
			/// ShouldSerialize&lt;Property&gt; naming pattern, so renaming a property means
			/// renaming its method too.
			/// </summary>
			private bool shouldSerializeMaximumTransmissionUnit = false;
			public bool ShouldSerializeMaximumTransmissionUnit()
			{
				return shouldSerializeMaximumTransmissionUnit;
			} // ShouldSerializeMaximumTransmissionUnit
			private bool shouldSerializeReceiveWindowSize = false;
			public bool ShouldSerializeReceiveWindowSize()
			{
				return shouldSerializeReceiveWindowSize;
			} // ShouldSerializeReceiveWindowSize
			private bool shouldSerializeTimeToLiveHops = false;
			public bool ShouldSerializeTimeToLiveHops()
			{
				return shouldSerializeTimeToLiveHops;
			} // ShouldSerializeTimeToLiveHops
			private bool shouldSerializeMaxDuplicateAcks = false;
			public bool ShouldSerializeMaxDuplicateAcks()
			{
				return shouldSerializeMaxDuplicateAcks;
			} // ShouldSerializeMaxDuplicateAcks
			private bool shouldSerializeTcp1323Opts = false;
			public bool ShouldSerializeTcp1323Opts()
			{
				return shouldSerializeTcp1323Opts;
			} // ShouldSerializeTcp1323Opts
			private bool shouldSerializeSelectiveAcks = false;
			public bool ShouldSerializeSelectiveAcks()
			{
				return shouldSerializeSelectiveAcks;
			} // ShouldSerializeSelectiveAcks
			private bool shouldSerializePathMTUBlackHoleDetect = false;
			public bool ShouldSerializePathMTUBlackHoleDetect()
			{
				return shouldSerializePathMTUBlackHoleDetect;
			} // ShouldSerializePathMTUBlackHoleDetect
			private bool shouldSerializePathMTUDiscovery = false;
			public bool ShouldSerializePathMTUDiscovery()
			{
				return shouldSerializePathMTUDiscovery;
			} // ShouldSerializePathMTUDiscovery
		}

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
			XmlSerializer serializer = new XmlSerializer(typeof(Network.Config));
			serializer.Serialize(wr, this.settings);
			// The writer wraps sb itself, so this reassignment yields the same builder.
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
			XmlSerializer deserializer = new XmlSerializer(typeof(Network.Config));
			// Elements present in the XML go through the setters, which raises their serialization
			// flags again and reapplies the range checks. An invalid value throws out of
			// Deserialize.
			settings = (Network.Config)deserializer.Deserialize(sr);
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
				// This member exists for the interface; configuration data goes through
				// Configuration instead.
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
	} // Network
}
