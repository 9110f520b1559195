/*
 * Exposes Windows memory-management tweaks as a plugin that holds one Config object, fills it from
 * SYSTEM.INI and the registry on Win9x or from the Memory Management registry key on NT, and
 * writes it back the same way in Apply. Load, SetDefaults, SetBest and DeserializeConfig each
 * replace the settings object, so whichever ran last decides what Apply writes. Config records
 * which properties were changed through its setters, and XmlSerializer consults the matching
 * ShouldSerialize methods so that SerializeConfig emits only those properties. The nested
 * converter supplies the drop-down list of sizes shown for two integer properties.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Xml.Serialization;
using Cylerio.XMark.Plugins;
using Cylerio.NETXP.Wrappers;
using Microsoft.Win32;

namespace Cylerio.XMark.Tweaks
{
	/// <summary>
	/// Derives from MarshalByRefObject so the plugin can be called across application domains by
	/// reference.
	/// </summary>
	public class MemoryMgmt : MarshalByRefObject, IPlugin, ITuneUp
	{
		
		#region Plugin Implementation

		/// <summary>
		/// Filled by SetPluginInfo and handed back unchanged by GetPluginInfo.
		/// </summary>
		private PluginInfo plgInfo;

		public MemoryMgmt() : base()
		{
			// Both fields are created here, so TuneUpErrors and Configuration are non-null until a
			// caller assigns null.
			errors = new TuneUpErrorCollection();
			settings = new Config();
		}

		/// <summary>
		/// A null lease means the remoting infrastructure never expires this object while its
		/// domain lives.
		/// </summary>
		public override Object InitializeLifetimeService()
		{
			return null;
		}

		#endregion

		#region ITuneUp Implementation

		/// <summary>
		/// Gives PropertyGrid-style editors a fixed list of sizes and accepts typed numbers; a
		/// typed number not yet in the list is added, so the list grows within this converter
		/// instance.
		/// </summary>
		[Serializable]
		public class ChunkSizeStandardValuesConverter : TypeConverter
		{
			private ArrayList values;

			public ChunkSizeStandardValuesConverter()
			{
				// Zero is kept in the list because zero means "use the system default" for both
				// properties that use this converter.
				int[] standardValues = {0, 1, 2, 4, 8, 16, 32, 64, 128, 256, 512, 1024};
				this.values = new ArrayList(standardValues);
			}

			public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
			{
				return true;
			}	

			public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
			{
				return new StandardValuesCollection(values );
			}

			public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
			{
				if( sourceType == typeof( String ) )
				{
					return true;
				}
				return base.CanConvertFrom (context, sourceType);
			}

			public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
			{
				if(value.GetType() == typeof(String))
				{
					// Parsed with int.Parse, which ignores the culture argument and throws
					// FormatException for non-numeric text.
					int cSzVal = int.Parse( (String)value );

					// Keeps the list ordered after insertion, e.g. typing "48" places 48 between
					// 32 and 64.
					if( !values.Contains( cSzVal ) )
					{
						values.Add( cSzVal );
						values.Sort();
					}

					return cSzVal;
				}
				// Non-string sources go to the base TypeConverter, which refuses conversions it
				// does not know.
				return base.ConvertFrom (context, culture, value);
			}
		}

		/// <summary>
		/// Also derives from MarshalByRefObject and returns a null lease, so the settings object
		/// can be edited across domains like its owner.
		/// </summary>
		public class Config : MarshalByRefObject
		{
			#region Member Variables

			private bool _clearpagefileatshutdown = false;
			private bool _disablepagingexecutive = false;
			private bool _largesystemcache = false;
			private bool _conservativeswapfileusage = false;
			private int _minfilecache = 0;
			private int _maxfilecache = 0;
			private int _namecache = 0;
			private int _pathcache = 0;
			private int _chunksize = 0;
			private int _iopagelocklimit = 0;
			private int _secondleveldatacache = 0;

			/// <summary>
			/// Each flag turns true the first time its setter receives a value different from the
			/// current one, and nothing resets it, so setting a value back to its default still
			/// leaves the property marked for serialization.
			/// </summary>
			private bool shouldSerializeClearPageFileAtShutdown = false;
			private bool shouldSerializeDisablePagingExecutive = false;
			private bool shouldSerializeLargeSystemCache = false;
			private bool shouldSerializeConservativeSwapfileUsage = false;
			private bool shouldSerializeMinFileCache = false;
			private bool shouldSerializeMaxFileCache = false;
			private bool shouldSerializeNameCache = false;
			private bool shouldSerializePathCache = false;
			private bool shouldSerializeChunkSize = false;
			private bool shouldSerializeIoPageLockLimit = false;
			private bool shouldSerializeSecondLevelDataCache = false;
			#endregion
			
			/// <summary>
			/// The Description, DefaultValue and Category attributes drive how the property appears
			/// in a property editor.
			/// </summary>
			[DescriptionAttribute("Should the page file's contents be cleared everytime the system is shut down? This adds more security but reduces shutdown speed.")]//attributes
			[DefaultValueAttribute(false)]
			[CategoryAttribute("Windows NT/2000/XP Settings")]
			public bool ClearPageFileAtShutdown
			{
				get
				{
					return this._clearpagefileatshutdown;
				} 
        
				set
				{
					// Assigning the current value is a no-op and does not mark the property.
					if (value != this._clearpagefileatshutdown)
					{
						this._clearpagefileatshutdown = value;
						this.shouldSerializeClearPageFileAtShutdown = true;
					}
				} 
			}

			[CategoryAttribute("Windows NT/2000/XP Settings")]
			[DefaultValueAttribute(false)]
			[DescriptionAttribute("Should the kernel always be kept in RAM?  This enhances performance.")]
			public bool DisablePagingExecutive
			{
				get
				{
					return this._disablepagingexecutive;
				} 
        
				set
				{
					if (value != this._disablepagingexecutive)
					{
						this._disablepagingexecutive = value;
						this.shouldSerializeDisablePagingExecutive = true;
					}
				} 
			}

			[CategoryAttribute("Windows NT/2000/XP Settings")]
			[DescriptionAttribute("Should the system optimize memory usage for largest disk cache? If False, more RAM will be given to programs.")]
			[DefaultValueAttribute(false)]
			public bool LargeSystemCache
			{
				get
				{
					return this._largesystemcache;
				} 
        
				set
				{
					if (value != this._largesystemcache)
					{
						this._largesystemcache = value;
						this.shouldSerializeLargeSystemCache = true;
					}
				} 
			}

			[CategoryAttribute("Windows 98/Me Settings")]
			[DefaultValueAttribute(false)]
			[DescriptionAttribute("Should the system use less of the swap file?")]
			public bool ConservativeSwapfileUsage
			{
				get
				{
					return this._conservativeswapfileusage;
				} 
        
				set
				{
					if (value != this._conservativeswapfileusage)
					{
						this._conservativeswapfileusage = value;
						this.shouldSerializeConservativeSwapfileUsage = true;
					}
				} 
			}

			[DefaultValueAttribute(0)]
			[DescriptionAttribute("This is the minimum disk cache size in KB. Set to 0 for default settings.")]
			[CategoryAttribute("Windows 98/Me Settings")]
			public int MinFileCache
			{
				get
				{
					return this._minfilecache;
				} 
        
				set
				{
					if (value < 0)
					{
						throw new ArgumentOutOfRangeException("MinFileCache", value, "Value cannot be less than 0.");//exception
					}

					// Queries physical memory on every assignment, including those made by Load,
					// SetBest and XML deserialization, so any of them can throw here.
					Win32.MEMORYSTATUS memstats = new Win32.MEMORYSTATUS();
					Win32.GlobalMemoryStatus( memstats );

					// dwTotalPhys is in bytes, so dividing by 2048 gives half of RAM in KB; with
					// 256 MB (268435456 bytes) the limit is 131072.
					if( value > ( memstats.dwTotalPhys / ( 1024 * 2 ) ) ) 
					{
						throw new ArgumentOutOfRangeException("MinFileCache", value, "Value cannot be more than half the total amount of system RAM.");//exception
					}

					if (value != this._minfilecache)
					{
						this._minfilecache = value;
						this.shouldSerializeMinFileCache = true;
					}
				} 
			}

			[CategoryAttribute("Windows 98/Me Settings")]
			[DefaultValueAttribute(0)]
			[DescriptionAttribute("This is the maximum disk cache size in KB. Set to 0 for default settings.")]
			public int MaxFileCache
			{
				get
				{
					return this._maxfilecache;
				} 
        
				set
				{
					if (value < 0)
					{
						throw new ArgumentOutOfRangeException("MaxFileCache", value, "Value cannot be less than 0.");//exception
					}

					Win32.MEMORYSTATUS memstats = new Win32.MEMORYSTATUS();
					Win32.GlobalMemoryStatus( memstats );

					// Dividing bytes by 1024 gives all of RAM in KB, so this limit is twice the
					// MinFileCache limit; the two values are not checked against each other.
					if( value > ( memstats.dwTotalPhys / 1024 ) )
					{
						throw new ArgumentOutOfRangeException("MaxFileCache", value, "Value cannot be more than the total amount of system RAM.");
					}

					if (value != this._maxfilecache)
					{
						this._maxfilecache = value;
						this.shouldSerializeMaxFileCache = true;
					}
				} 
			}

			[DescriptionAttribute("This indicates how many file names should be cached by the system. Maximum 65,535. Set to 0 for default settings.")]
			[CategoryAttribute("Windows 98/Me Settings")]
			[DefaultValueAttribute(0)]
			public int NameCache
			{
				get
				{
					return this._namecache;
				} 
        
				set
				{
					if (value < 0)
					{
						throw new ArgumentOutOfRangeException("NameCache", value, "Value cannot be less than 0.");//exception
					}
					// The 65535 ceiling matches Apply, which stores this value in only the two low
					// bytes of a binary registry value.
					if (value > 65535)
					{
						throw new ArgumentOutOfRangeException("NameCache", value, "Value cannot be more than 65535.");//exception
					}
					if (value != this._namecache)
					{
						this._namecache = value;
						this.shouldSerializeNameCache = true;
					}
				} 
			}

			[CategoryAttribute("Windows 98/Me Settings")]
			[DefaultValueAttribute(0)]
			[DescriptionAttribute("This indicates how many paths should be cached by the system. Maximum 65,535. Set to 0 for default settings.")]
			public int PathCache
			{
				get
				{
					return this._pathcache;
				} 
        
				set
				{
					if (value < 0)
					{
						throw new ArgumentOutOfRangeException("PathCache", value, "Value cannot be less than 0.");//exception
					}
					if (value > 65535)
					{
						throw new ArgumentOutOfRangeException("PathCache", value, "Value cannot be more than 65535.");//exception
					}
					if (value != this._pathcache)
					{
						this._pathcache = value;
						this.shouldSerializePathCache = true;
					}
				} 
			}

			/// <summary>
			/// ChunkSize and SecondLevelDataCache take any integer, negatives included; the
			/// converter only offers suggestions.
			/// </summary>
			[DescriptionAttribute("This indicates the size of the smallest unit of disk cache. Set to 0 for default settings.")]
			[DefaultValueAttribute(0)]
			[CategoryAttribute("Windows 98/Me Settings")]
			[TypeConverter(typeof(ChunkSizeStandardValuesConverter))]
			public int ChunkSize
			{
				get
				{
					return this._chunksize;
				} 
        
				set
				{
					if (value != this._chunksize)
					{
						this._chunksize = value;
						this.shouldSerializeChunkSize = true;
					}
				} 
			}

			[CategoryAttribute("Windows NT/2000/XP Settings")]
			[DescriptionAttribute("The number of system pages (4 KB each) that the system can allocate and lock for disk I/O. Set to 0 for default settings. Use a value of 128 times the system RAM in MB.")]
			[DefaultValueAttribute(0)]
			public int IoPageLockLimit
			{
				get
				{
					return this._iopagelocklimit;
				} 
        
				set
				{
					if (value < 0)
					{
						throw new ArgumentOutOfRangeException("IoPageLockLimit", value, "Value cannot be less than 0.");//exception
					}
					if (value != this._iopagelocklimit)
					{
						this._iopagelocklimit = value;
						this.shouldSerializeIoPageLockLimit = true;
					}
				} 
			}

			[DescriptionAttribute("The amount of level-2 cache (in KB) on the CPU. Set to 0 for default settings.")]
			[TypeConverter(typeof(ChunkSizeStandardValuesConverter))]
			[CategoryAttribute("Windows NT/2000/XP Settings")]
			[DefaultValueAttribute(0)]
			public int SecondLevelDataCache
			{
				get
				{
					return this._secondleveldatacache;
				} 
        
				set
				{
					if (value != this._secondleveldatacache)
					{
						this._secondleveldatacache = value;
						this.shouldSerializeSecondLevelDataCache = true;
					}
				} 
			}

			/// <summary>
			/// A public parameterless constructor is required by XmlSerializer, and Apply also
			/// builds one to obtain the default value of each field.
			/// </summary>
			public Config(): base()
			{}
			

			public override Object InitializeLifetimeService()
			{
				return null;
			}

			/// <summary>
			/// XmlSerializer calls these ShouldSerialize methods by naming convention to decide
			/// whether to write each property.
			/// </summary>
			public bool ShouldSerializeClearPageFileAtShutdown()
			{         
				return this.shouldSerializeClearPageFileAtShutdown;
			}

			public bool ShouldSerializeDisablePagingExecutive()
			{         
				return this.shouldSerializeDisablePagingExecutive;
			}

			public bool ShouldSerializeLargeSystemCache()
			{         
				return this.shouldSerializeLargeSystemCache;
			}

			public bool ShouldSerializeConservativeSwapfileUsage()
			{         
				return this.shouldSerializeConservativeSwapfileUsage;
			}

			public bool ShouldSerializeMinFileCache()
			{         
				return this.shouldSerializeMinFileCache;
			}

			public bool ShouldSerializeMaxFileCache()
			{         
				return this.shouldSerializeMaxFileCache;
			}

			public bool ShouldSerializeNameCache()
			{         
				return this.shouldSerializeNameCache;
			}

			public bool ShouldSerializePathCache()
			{         
				return this.shouldSerializePathCache;
			}

			public bool ShouldSerializeChunkSize()
			{         
				return this.shouldSerializeChunkSize;
			}

			public bool ShouldSerializeIoPageLockLimit()
			{         
				return this.shouldSerializeIoPageLockLimit;
			}

			public bool ShouldSerializeSecondLevelDataCache()
			{         
				return this.shouldSerializeSecondLevelDataCache;
			}
		}

		/// <summary>
		/// Reports support on every platform; Apply and Load branch between Win9x and NT
		/// themselves.
		/// </summary>
		public bool IsSupported
		{
			get
			{
				return true;
			}
		}

		public string Name
		{
			get
			{
				return "Memory Management";
			}
		}

		public string Category
		{
			get
			{
				return "System";
			}
		}

		public string Description
		{
			get
			{
				return "Configures how Windows manages memory.";
			}
		}

		
		/// <summary>
		/// Errors collection is created in the constructor; nothing in this class adds to it.
		/// </summary>
		public TuneUpErrorCollection TuneUpErrors
		{
			get
			{
				return errors;
			}
			set
			{
				errors = value;
			}
		}

		/// <summary>
		/// maxlen is physical RAM in KB, and every recognized bias starts from SetDefaults so
		/// earlier changes are discarded; with 256 MB, maxlen is 262144, Boost on Win9x sets both
		/// file caches to 87381, and on NT sets IoPageLockLimit to 256 * 100 = 25600.
		/// </summary>
		public void SetBest( TuneUpBias bias )
		{
			int maxlen;
			Win32.MEMORYSTATUS ms = new Win32.MEMORYSTATUS();
			Win32.GlobalMemoryStatus( ms );
			maxlen = ms.dwTotalPhys / 1024;
			// A bias other than Boost, Best or Compromise leaves the current settings untouched.
			if( bias == TuneUpBias.Boost )
			{
				this.SetDefaults();
				if( Environment.OSVersion.Platform.Equals( PlatformID.Win32Windows ) ) 
				{
					settings.ChunkSize = 256;
					settings.ConservativeSwapfileUsage = true;
					settings.MaxFileCache = maxlen / 3;
					settings.MinFileCache = maxlen / 3;
					settings.NameCache = 4000;
					settings.PathCache = 128;
				}
				else
				{
					settings.DisablePagingExecutive = true;
					settings.IoPageLockLimit = ( maxlen / 1024 ) * 100;
				}
			}
			// Best only touches NT; on Win9x it reduces to SetDefaults.
			if( bias == TuneUpBias.Best )
			{
				this.SetDefaults();
				if( !Environment.OSVersion.Platform.Equals( PlatformID.Win32Windows ) ) 
				{
					settings.ClearPageFileAtShutdown = true;
				}
			}
			if( bias == TuneUpBias.Compromise )
			{
				this.SetDefaults();
				if( Environment.OSVersion.Platform.Equals( PlatformID.Win32Windows ) )
				{
					settings.ChunkSize = 1024;
					settings.ConservativeSwapfileUsage = true;
					// maxlen / 2 fits MaxFileCache, whose limit is all of RAM, while MinFileCache
					// stays at a third to remain under its half-of-RAM limit.
					settings.MaxFileCache = maxlen / 2;
					settings.MinFileCache = maxlen / 3;
					settings.NameCache = 8000;
					settings.PathCache = 400;
				}
				else
				{
					settings.DisablePagingExecutive = true;
					settings.IoPageLockLimit = ( maxlen / 1024 ) * 200;
					settings.LargeSystemCache = true;
				}
			}
		}

		/// <summary>
		/// The setter casts directly, so a non-Config object throws InvalidCastException and a null
		/// replaces the settings with null.
		/// </summary>
		public Object Configuration
		{
			get
			{
				return settings;
			}
			set
			{
				settings = (Config) value;
			}
		}
		
		/// <summary>
		/// Writes the value only when it differs from the default and otherwise removes it; passing
		/// false makes a missing value not an error. Equals compares boxed ints by value.
		/// </summary>
		private void PutOrDelValue( Microsoft.Win32.RegistryKey key, string name, object val, object defVal )
		{
			if( !val.Equals( defVal ) )
			{
				key.SetValue( name, val );
			}
			else
			{
				key.DeleteValue( name, false );
			}
		}

		/// <summary>
		/// Requires write access to HKEY_LOCAL_MACHINE, and on Win9x to SYSTEM.INI as well.
		/// </summary>
		public void Apply()
		{
			if( Environment.OSVersion.Platform.Equals( PlatformID.Win32Windows ) ) //Win9x
			{
				RegistryKey oKey;
				// The parent of the system directory is the Windows directory, where SYSTEM.INI
				// lives.
				string sysdir = Path.GetDirectoryName( Environment.SystemDirectory );
				// A zero setting writes an empty value for the key rather than the number 0.
				Win32.WritePrivateProfileString( "vcache", "ChunkSize", settings.ChunkSize == 0 ? "" : settings.ChunkSize.ToString(), sysdir + @"\SYSTEM.INI" );
				Win32.WritePrivateProfileString( "vcache", "MinFileCache", settings.MinFileCache == 0 ? "" : settings.MinFileCache.ToString(), sysdir + @"\SYSTEM.INI" );
				Win32.WritePrivateProfileString( "vcache", "MaxFileCache", settings.MaxFileCache == 0 ? "" : settings.MaxFileCache.ToString(), sysdir + @"\SYSTEM.INI" );
				Win32.WritePrivateProfileString( "386Enh", "ConservativeSwapfileUsage", settings.ConservativeSwapfileUsage ? "1" : "", sysdir + @"\SYSTEM.INI" );
				// Custom caches are written only when both are non-zero; otherwise the Server
				// template's values are copied in instead.
				if( settings.NameCache != 0 && settings.PathCache != 0 )
				{
					RegistryKey kFs = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( @"System\CurrentControlSet\control\FileSystem", true );
					oKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( @"Software\Microsoft\Windows\CurrentVersion\FS Templates", true );
					// The FS Templates default value names the active template; Load reads back
					// NameCache and PathCache only when it equals "XMark7".
					oKey.SetValue( "", "XMark7" );
					oKey.Close();
					oKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey( @"Software\Microsoft\Windows\CurrentVersion\FS Templates\XMark7" );
					oKey.SetValue( "", "XMark 7.0 Settings" );
					// Registry binary values are four little-endian bytes with the upper two
					// always zero, e.g. 4000 = 0x0FA0 becomes A0 0F 00 00.
					byte[] cacheBytes = new byte[4]; cacheBytes[2] = 0; cacheBytes[3] = 0;
				
					cacheBytes[0] = (byte) ( settings.NameCache & 0xFF );
					cacheBytes[1] = (byte) ( settings.NameCache >> 8 );
					oKey.SetValue( "NameCache", cacheBytes );
					// The same bytes go both to the template key and to the live FileSystem key.
					kFs.SetValue( "NameCache", cacheBytes );
					cacheBytes[0] = (byte) ( settings.PathCache & 0xFF );
					cacheBytes[1] = (byte) ( settings.PathCache >> 8 );
					oKey.SetValue( "PathCache", cacheBytes );
					kFs.SetValue( "PathCache", cacheBytes );
					oKey.Close();
					kFs.Close();
				}
				else
				{
					// Unlike the branch above, any failure here (a missing key or template value)
					// is swallowed and nothing further is written.
					try
					{
						RegistryKey kFs = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( @"System\CurrentControlSet\control\FileSystem", true );
						oKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( @"Software\Microsoft\Windows\CurrentVersion\FS Templates", true );
						oKey.SetValue( "", "Server" );
						oKey.Close();
						oKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( @"Software\Microsoft\Windows\CurrentVersion\FS Templates\Server" );
						kFs.SetValue( "NameCache", oKey.GetValue( "NameCache" ) );
						kFs.SetValue( "PathCache", oKey.GetValue( "PathCache" ) );
						kFs.Close();
						oKey.Close();
					}
					catch (Exception)
					{
						//Do not apply.
					}
				}
			}
			else //NT
			{
				// Opened writable because PutOrDelValue may set or delete values under it.
				RegistryKey mmKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( @"System\CurrentControlSet\Control\Session Manager\Memory Management", true );
				// A fresh Config supplies the defaults that decide between writing and deleting
				// each value.
				Config tempcfg = new Config();
				// Boolean settings are stored as the integers 1 and 0.
				PutOrDelValue( mmKey, "ClearPageFileAtShutdown", settings.ClearPageFileAtShutdown ? 1 : 0, tempcfg.ClearPageFileAtShutdown ? 1 : 0 );
				PutOrDelValue( mmKey, "DisablePagingExecutive", settings.DisablePagingExecutive ? 1 : 0, tempcfg.DisablePagingExecutive ? 1 : 0 );
				PutOrDelValue( mmKey, "LargeSystemCache", settings.LargeSystemCache ? 1 : 0, tempcfg.LargeSystemCache ? 1 : 0 );
				PutOrDelValue( mmKey, "IoPageLockLimit", settings.IoPageLockLimit, tempcfg.IoPageLockLimit );
				PutOrDelValue( mmKey, "SecondLevelDataCache", settings.SecondLevelDataCache, tempcfg.SecondLevelDataCache );
				mmKey.Close();
			}
		}

		public void Load()
		{
			// Starts from defaults, so anything not found below stays at zero or false.
			settings = new Config();
			if( Environment.OSVersion.Platform.Equals( PlatformID.Win32Windows ) ) //Win9x
			{
				RegistryKey oKey;
				string sysdir = Path.GetDirectoryName( Environment.SystemDirectory );
				// GetPrivateProfileInt returns the given default 0 when the key is missing; the
				// result still passes through the setters, so a MinFileCache over half of current
				// RAM throws.
				settings.ChunkSize = (int)Win32.GetPrivateProfileInt( "vcache", "ChunkSize", 0x00, sysdir + @"\SYSTEM.INI" );
				settings.MinFileCache = (int)Win32.GetPrivateProfileInt( "vcache", "MinFileCache", 0x00, sysdir + @"\SYSTEM.INI" );
				settings.MaxFileCache = (int)Win32.GetPrivateProfileInt( "vcache", "MaxFileCache", 0x00, sysdir + @"\SYSTEM.INI" );
				// Only a stored value of exactly 1 counts as enabled.
				settings.ConservativeSwapfileUsage = Win32.GetPrivateProfileInt( "386Enh", "ConservativeSwapfileUsage", 0x00, sysdir + @"\SYSTEM.INI" ) == 1;
				oKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( @"Software\Microsoft\Windows\CurrentVersion\FS Templates" );
				string templateName = (string) oKey.GetValue( "" );
				oKey.Close();
				// "XMark7".Equals tolerates a null template name; with any other template both
				// caches stay 0.
				if( "XMark7".Equals( templateName ) )
				{
					oKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( @"Software\Microsoft\Windows\CurrentVersion\FS Templates\XMark7" );
					byte[] nameCacheBytes = (byte[])oKey.GetValue( "NameCache" );
					byte[] pathCacheBytes = (byte[])oKey.GetValue( "PathCache" );
					oKey.Close();
					// Reverses the little-endian packing from Apply: bytes A0 0F give (0x0F << 8)
					// | 0xA0 = 4000.
					int high = nameCacheBytes[1];
					int low = nameCacheBytes[0];
					high <<= 8;
					settings.NameCache = high | low;
					high = pathCacheBytes[1];
					low = pathCacheBytes[0];
					high <<= 8;
					settings.PathCache = high | low;
				}
			}
			else //NT
			{
				RegistryKey mmKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( @"System\CurrentControlSet\Control\Session Manager\Memory Management" );
				// Each read has its own try so a missing value (null cannot be unboxed to int) or
				// a value of another type leaves only that setting at its default.
				try
				{
					settings.ClearPageFileAtShutdown = ((int)mmKey.GetValue( "ClearPageFileAtShutdown" )) == 1;
				}
				catch (Exception)
				{
					//do nothing
				}
				try
				{
					settings.DisablePagingExecutive = ((int)mmKey.GetValue( "DisablePagingExecutive" )) == 1;
				}
				catch (Exception)
				{
					//do nothing
				}
				try
				{
					settings.IoPageLockLimit = (int)mmKey.GetValue( "IoPageLockLimit" );
				}
				catch (Exception)
				{
					//do nothing
				}
				try
				{
					settings.LargeSystemCache = ((int)mmKey.GetValue( "LargeSystemCache" )) == 1;
				}
				catch (Exception)
				{
					//do nothing
				}
				try
				{
					settings.SecondLevelDataCache = (int)mmKey.GetValue( "SecondLevelDataCache" );
				}
				catch (Exception)
				{
					//do nothing
				}

				mmKey.Close();
			}
		}

		/// <summary>
		/// Replacing the object also clears every shouldSerialize flag.
		/// </summary>
		public void SetDefaults()
		{
			this.settings = new Config();
		}

		/// <summary>
		/// Produces XML holding only the properties whose ShouldSerialize methods return true; with
		/// fresh defaults that is just the root element.
		/// </summary>
		public void SerializeConfig( out string outStream ) 
		{
			outStream = "";
			StringBuilder sb = new StringBuilder();
			StringWriter writer = new StringWriter( sb );
			XmlSerializer ser = new XmlSerializer( typeof(Config) );
			ser.Serialize( writer, this.settings );
			sb = writer.GetStringBuilder();
			writer.Close();
			outStream = sb.ToString();
		}
		
		/// <summary>
		/// Deserializing runs the Config setters, so range checks apply and only values that differ
		/// from defaults become marked for later serialization.
		/// </summary>
		public void DeserializeConfig( string inStream ) 
		{
			StringReader reader = new StringReader( inStream );
			XmlSerializer ser = new XmlSerializer( typeof(Config) );
			this.settings = (Config)ser.Deserialize( reader );
			reader.Close();
		}

		public void SetPluginInfo(PluginInfo info)
		{
			plgInfo = info;
		}

		public void GetPluginInfo(out PluginInfo info)
		{
			info = this.plgInfo;
		}

		/// <summary>
		/// Returns null and ignores assignments; the plugin's settings travel through
		/// Configuration, and SaveSettings and LoadSettings below do nothing.
		/// </summary>
		public Object Settings
		{
			get
			{
				return null;
			}
			set {}
		}

		public void SaveSettings() {}

		public void LoadSettings() {}
		#endregion
   
		#region Member Variables
		private TuneUpErrorCollection errors;
		/// <summary>
		/// Replaced wholesale by Load, SetDefaults, DeserializeConfig and the Configuration setter,
		/// and read by Apply and SerializeConfig.
		/// </summary>
		private Config settings;
		#endregion
	}
}
