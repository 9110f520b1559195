/*
 * Reads the startup programs listed in the Run and Run_Disabled registry keys under both the local
 * machine and the current user, plus the NT service shutdown timeout, into a Config object.
 * SetBest and SetDefaults change that Config in memory, and Apply writes it back by deleting and
 * recreating all four keys. The Config goes in and out through the Configuration property or as
 * XML through XmlSerializer, which honours the ShouldSerialize flags kept by Config and
 * StartupProgram. In the property grid, the collection editor opens the StartupPrograms dialog on
 * a copy of the list and returns the copy only when the user clicks OK. Load or DeserializeConfig
 * should run before Apply, because a freshly constructed Config holds an empty list and Apply
 * would then leave all four keys empty.
 */
using System;
using Cylerio.XMark.Plugins;
using Microsoft.Win32;
using System.Text;
using System.IO;
using System.Xml.Serialization;

using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;

using System.Windows.Forms;
using System.Windows.Forms.Design;
using Cylerio.NETXP.Controls;


namespace Cylerio.XMark.Tweaks {
	/// <summary>
	/// A plugin to configure startup programs and shutdown.
	/// </summary>
	public class Startup : MarshalByRefObject, IPlugin, ITuneUp {

		/// <summary>
		/// Stored by SetPluginInfo and handed back by GetPluginInfo; nothing else in this class
		/// reads it.
		/// </summary>
		PluginInfo plgInfo;
		/// <summary>
		/// Created in the constructor and exposed through TuneUpErrors; no code in this class adds
		/// errors to it.
		/// </summary>
		TuneUpErrorCollection errors;

		/// <summary>
		/// Constructs a new <see cref="Startup"/> instance.
		/// </summary>
		public Startup() { 
			errors = new TuneUpErrorCollection();
			settings = new Config();
		}

		/// <summary>
		/// A null lease means the remoting infrastructure never expires this object while a client
		/// in another application domain still holds a reference to it.
		/// </summary>
		public override object InitializeLifetimeService() {
			return null;
		}

		public string Name {
			get { 
				return "Startup and Shutdown";
			}
		}

		public string Category {
			get { 
				return "System";
			}
		}

		public string Description {
			get { 
				return "Configures startup programs and shutdown settings.";
			}
		}

		/// <summary>
		/// Reported as supported on every platform; the NT-only timeout setting is guarded inside
		/// Load and Apply instead.
		/// </summary>
		public bool IsSupported {
			get { 
				return true;
			}
		}

		public TuneUpErrorCollection TuneUpErrors {
			get { 
				return errors;
			}
			set { 
				errors = value;
			}
		}
		
		/// <summary>
		/// The three biases are tested independently, so any other bias value leaves the settings
		/// unchanged. The shutdown timeout becomes 10000 ms for HighPerformance and 5000 ms for
		/// LowPerformance, against a default of 20000 ms.
		/// </summary>
		public void SetBest(TuneUpBias bias) {

			if (bias == TuneUpBias.HighPerformance) {
				settings.WaitToKillServiceTimeout = 10000;
			}

			if (bias == TuneUpBias.Default) {
				SetDefaults();
			}

			if (bias == TuneUpBias.LowPerformance) {
				settings.WaitToKillServiceTimeout = 5000;
				// Prefixes are matched after lowercasing, so a value named "RealPlayer" becomes
				// "realplayer", matches "real" and is disabled. Only the in-memory flag changes;
				// the registry is untouched until Apply runs.
				foreach(StartupProgram sp in settings.StartupPrograms) {
					if (sp.Name.ToLower().StartsWith("tweak ui")) {
						sp.Enabled = false;
					}
					if (sp.Name.ToLower().StartsWith("createcd")) {
						sp.Enabled = false;
					}
					if (sp.Name.ToLower().StartsWith("real")) {
						sp.Enabled = false;
					}
					if (sp.Name.ToLower().StartsWith("quicktime")) {
						sp.Enabled = false;
					}
					if (sp.Name.ToLower().StartsWith("msconfig")) {
						sp.Enabled = false;
					}
					if (sp.Name.ToLower().StartsWith("ctfmon")) {
						sp.Enabled = false;
					}
				}
			}
		}

		/// <summary>
		/// Replaced outright by Load, DeserializeConfig and the Configuration setter, while SetBest
		/// and SetDefaults change it in place.
		/// </summary>
		Config settings;

		/// <summary>
		/// Gets or sets the configuration of this <see cref="ITuneUp"/>. You should always pass a clone of this object instead of the
		/// original, because the original may be a substructure of a bigger object, in which case assignment of the public property
		/// of the bigger object will still not replace the original object.
		/// </summary>
		public object Configuration {
			get { 
				return settings;
			}
			set { 
				// A value that is not a Config throws InvalidCastException here; a null is stored
				// as it is.
				settings = (Config) value;
			}
		}

		/// <summary>
		/// Writes val only when it differs from defVal and otherwise removes the value so the
		/// system default applies. Passing false to DeleteValue means a missing name is not an
		/// error. val itself must be non-null because Equals is called on it.
		/// </summary>
		void PutOrDelValue(RegistryKey key, string name, object val, object defVal) {
			if (!val.Equals(defVal)) {
				key.SetValue(name, val);
			} else {
				key.DeleteValue(name, false);
			}
		}


		public void Apply() {
			RegistryKey key;

			if (System.Environment.OSVersion.Platform.Equals(PlatformID.Win32NT)) {
				key = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Control", true);
				// The timeout is stored as string text, for example 20000 becomes "20000", and
				// Load reads it back with int.Parse.
				key.SetValue("WaitToKillServiceTimeout", settings.WaitToKillServiceTimeout.ToString());
				key.Close();			
			}

			// Failures to delete, such as a missing key, are swallowed; the CreateSubKey calls
			// below then make sure each of the four keys exists again, now empty.
			try {
				Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run");
			} catch (Exception) {
			}

			try {
				Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run_Disabled");
			} catch (Exception) {
			}

			try {
				Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run");
			} catch (Exception) {
			}

			try {
				Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run_Disabled");
			} catch (Exception) {
			}

			Registry.LocalMachine.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run").Close();
			Registry.LocalMachine.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run_Disabled").Close();
			Registry.CurrentUser.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run").Close();
			Registry.CurrentUser.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run_Disabled").Close();

			// Each program goes into the Run key when enabled and into Run_Disabled when disabled,
			// under the hive chosen by Key. Because every key was emptied first, an entry removed
			// from the collection disappears from the registry.
			foreach (StartupProgram sp in settings.StartupPrograms) {
				if (sp.Key == RegKey.System) {
					if (sp.Enabled) {
						key = Registry.LocalMachine.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run");
					} else {
						key = Registry.LocalMachine.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run_Disabled");
					}
				} else {
					if (sp.Enabled) {
						key = Registry.CurrentUser.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run");
					} else {
						key = Registry.CurrentUser.CreateSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run_Disabled");
					}
				}

				
				// Every path is written as a string value, whatever registry type it had when it
				// was read. If two entries share a name within the same key, the later one
				// overwrites the earlier.
				key.SetValue(sp.Name, sp.Path);

				key.Close();
			}

		}
		
		/// <summary>
		/// Starts from a fresh Config, so edits that were never applied are discarded. The four
		/// keys are read in a fixed order (machine Run, machine Run_Disabled, user Run, user
		/// Run_Disabled). The hive sets Key and the subkey sets Enabled.
		/// </summary>
		public void Load() {
			settings = new Config();
			RegistryKey key;

			// load startup programs
			try {
				// If the key is missing, OpenSubKey returns null and GetValueNames throws; the
				// catch below absorbs this. Entries added before a failure part-way through the
				// loop are kept.
				key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run");
				foreach(string name in key.GetValueNames()) {
					StartupProgram sp = new StartupProgram();
					sp.Name = name;
					sp.Key = RegKey.System;
					// Data of any registry type is taken as its ToString text (empty when it comes
					// back null), and Apply writes it back as a string.
					sp.Path = Convert.ToString(key.GetValue(name));
					sp.Enabled = true;
					settings.StartupPrograms.Add(sp);
				}
				key.Close();
			} catch (Exception) {
				// the 'Run' key doesn't exist, which is okay
			}

			try {
				key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run_Disabled");
				foreach(string name in key.GetValueNames()) {
					StartupProgram sp = new StartupProgram();
					sp.Name = name;
					sp.Key = RegKey.System;
					sp.Path = Convert.ToString(key.GetValue(name));
					sp.Enabled = false;
					settings.StartupPrograms.Add(sp);
				}
				key.Close();
			} catch (Exception) {
				// the 'Run' key doesn't exist, which is okay
			}

			try {
				key = Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run");
				foreach(string name in key.GetValueNames()) {
					StartupProgram sp = new StartupProgram();
					sp.Name = name;
					sp.Key = RegKey.User;
					sp.Path = Convert.ToString(key.GetValue(name));
					sp.Enabled = true;
					settings.StartupPrograms.Add(sp);
				}
				key.Close();
			} catch (Exception) {
				// the 'Run' key doesn't exist, which is okay
			}

			try {
				key = Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run_Disabled");
				foreach(string name in key.GetValueNames()) {
					StartupProgram sp = new StartupProgram();
					sp.Name = name;
					sp.Key = RegKey.User;
					sp.Path = Convert.ToString(key.GetValue(name));
					sp.Enabled = false;
					settings.StartupPrograms.Add(sp);
				}
				key.Close();
			} catch (Exception) {
				// the 'Run' key doesn't exist, which is okay
			}

			// load shutdown config
			if (System.Environment.OSVersion.Platform.Equals(PlatformID.Win32NT)) {
				// If the value is absent or not an integer, the parse throws and the Config
				// default of 20000 stays in place.
				key = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Control");
				
				try {
					settings.WaitToKillServiceTimeout = int.Parse(key.GetValue("WaitToKillServiceTimeout").ToString());
				} catch (Exception) {
					
				}

				key.Close();
			}

			
		}
		
		/// <summary>
		/// Keeps the current list of entries and only re-enables them; it does not reload from the
		/// registry.
		/// </summary>
		public void SetDefaults() {

			settings.WaitToKillServiceTimeout = 20000;

			foreach (StartupProgram sp in settings.StartupPrograms) {
				sp.Enabled = true;
			}



		}

		/// <summary>
		/// XmlSerializer writes a property only when its ShouldSerialize method returns true and it
		/// differs from its DefaultValue. For example, a loaded timeout of 20000 never trips its
		/// setter flag, so it is omitted, while 10000 is written.
		/// </summary>
		public void SerializeConfig(out string outStream) {
			outStream = "";
			StringBuilder xmlResult = new StringBuilder();

			StringWriter xmlToStr = new StringWriter(xmlResult);

			XmlSerializer ser = new XmlSerializer(typeof(Config));
			ser.Serialize(xmlToStr, settings);
			xmlResult = xmlToStr.GetStringBuilder();
			xmlToStr.Close();
			outStream = xmlResult.ToString();

		}

		/// <summary>
		/// XmlSerializer throws on malformed XML before the assignment, so in that case the
		/// previous settings remain.
		/// </summary>
		public void DeserializeConfig(string inStream) {
			StringReader xmlFromStr = new StringReader(inStream);
			XmlSerializer ser = new XmlSerializer(typeof(Config));
			settings = (Config) ser.Deserialize(xmlFromStr);
			xmlFromStr.Close();

		}

		/// <summary>
		/// Sets the shared <see cref="PluginInfo"/> instance.
		/// </summary>
		public void SetPluginInfo(PluginInfo info) {
			plgInfo = info;
		}

		/// <summary>
		/// Gets the shared <see cref="PluginInfo"/> instance.
		/// </summary>
		public void GetPluginInfo(out PluginInfo info) {
			info = plgInfo;
		}
		
		/// <summary>
		/// The plugin keeps no settings of its own; all of its state travels through Configuration.
		/// </summary>
		public object Settings { 
			get {return null;}
			set {}
		}
		
		public void SaveSettings() {}
		
		public void LoadSettings() {}


		/// <summary>
		/// Represents the configuration for the plugin.
		/// </summary>
		public class Config : MarshalByRefObject {

			public Config() {
				_startupprograms = new StartupProgramCollection();
			}

			public override object InitializeLifetimeService() {
				return null;
			}
			
			[Category("Windows NT/2000/XP Shutdown Settings"), DefaultValue(20000), 
			Description("The amount of time in milliseconds Windows should wait for services to shut down. The default is 20000 ms.")]
			public int WaitToKillServiceTimeout {
				get {
					return _waittokillservicetimeout;
				}
				set {
					// The flag is set only on a real change, so assigning the current value, such
					// as the initial 20000, keeps the property out of the XML.
					if (value != _waittokillservicetimeout) {
						_waittokillservicetimeout = value;
						shouldSerializeWaitToKillServiceTimeout = true;
					}
				}
			}

			int _waittokillservicetimeout = 20000;

			[Category("Startup Settings"),
			Description("Click (...) to configure startup programs."),
			Editor(typeof(StartupProgramCollectionEditor), typeof(UITypeEditor))]
			public StartupProgramCollection StartupPrograms {
				get {
					return _startupprograms;
				}
				set {
					this._startupprograms = value;
				}
			}

			StartupProgramCollection _startupprograms;
			
			bool shouldSerializeWaitToKillServiceTimeout = false;
			/// <summary>
			/// Unlike the timeout, the program list is always serialized.
			/// </summary>
			bool shouldSerializeStartupPrograms = true;

			public bool ShouldSerializeWaitToKillServiceTimeout() {
				return this.shouldSerializeWaitToKillServiceTimeout;
			}
			public bool ShouldSerializeStartupPrograms() {
				return this.shouldSerializeStartupPrograms;
			}
		}

		[Serializable]
		public enum RegKey {
			System = 0,
			User = 1
		}

		[Serializable]
		public class StartupProgram {
			
			/// <summary>
			/// A new instance has Key System, Enabled true, and null Name and Path, with every
			/// serialization flag false until a setter sees a different value.
			/// </summary>
			public StartupProgram () {
				
			}

			[Category("Startup Program Settings"),
			Description("The name of the program. This corresponds to the registry value's name.")]
			public string Name {
				get {
					return this._name;
				}
				set {
					if (value != this._name) {
						this._name = value;
						this.shouldSerializeName = true;
					}
				}
			}
			

			[Category("Startup Program Settings"),
			Description("The registry key. If this is System, the program will start before any user has logged in. If it it User, " +
				"the program will start when the current user logs in.")]
			public RegKey Key {
				get {
					return this._key;
				}
				set {
					if (value != this._key) {
						this._key = value;
						this.shouldSerializeKey = true;
					}
				}
			}
			
			[Category("Startup Program Settings"),
			Description("The path to the EXE file that is executed.")]
			public string Path {
				get {
					return this._path;
				}
				set {
					if (value != this._path) {
						this._path = value;
						this.shouldSerializePath = true;
					}
				}
			}
			
			[DefaultValue(true), Category("Startup Program Settings"),
			Description("Enables or disables this startup program.")]
			public bool Enabled {
				get {
					return this._enabled;
				}
				set {
					if (value != this._enabled) {
						this._enabled = value;
						this.shouldSerializeEnabled = true;
					}
				}
			}
			

			string _name;
			RegKey _key = RegKey.System;
			string _path;
			bool _enabled = true;

			bool shouldSerializeName = false;
			bool shouldSerializeKey = false;
			bool shouldSerializePath = false;
			bool shouldSerializeEnabled = false;

			public bool ShouldSerializeName() {
				return this.shouldSerializeName;
			}
			public bool ShouldSerializeKey() {
				return this.shouldSerializeKey;
			}
			public bool ShouldSerializePath() {
				return this.shouldSerializePath;
			}
			public bool ShouldSerializeEnabled() {
				return this.shouldSerializeEnabled;
			}
			
		}

		[Serializable]
		public class StartupProgramCollection : System.Collections.IList {
			
			private System.Collections.ArrayList List;
			
			public StartupProgramCollection() {
				List = new System.Collections.ArrayList();
			}

			/// <summary>
			/// Builds the summary text shown for the collection, for example "A, System, C:\a.exe,
			/// Enabled · B, User, , Disabled"; a null path or name simply contributes nothing.
			/// </summary>
			public override string ToString() {
				string summary = "";
				foreach (StartupProgram sp in this) {
					if (summary.Length > 0) {
						summary += " · ";
					}
					summary += sp.Name + ", ";
					summary += sp.Key.ToString() + ", ";
					summary += sp.Path + ", ";
					summary += sp.Enabled ? "Enabled" : "Disabled";
				}
				return summary;
			}
			
			public void CopyTo(Array array, int index) {
				List.CopyTo(array, index);
			}
			
			public int Add(StartupProgram item) {
				int index = List.Add(item);
				this.RaiseChanged();
				return index;
			}
			
			/// <summary>
			/// Raises Changed once after all the items are added, not once per item.
			/// </summary>
			public void AddRange(StartupProgram[] items) {
				foreach (StartupProgram sProgram in items) {
					this.List.Add(sProgram);
				}
				this.RaiseChanged();
			}
			
			public void Insert(int index, StartupProgram item) {
				this.List.Insert(index, item);
				this.RaiseChanged();
			}

			public void RemoveAt(int index) {
				this.List.RemoveAt(index);
				this.RaiseChanged();
			}

			/// <summary>
			/// Changed fires only when the item was actually present; an absent item is ignored
			/// silently.
			/// </summary>
			public void Remove(StartupProgram item) {
				if (this.List.Contains(item)) {
					this.List.Remove(item);
					this.RaiseChanged();
				}
			}

			public bool Contains(StartupProgram item) {
				return this.List.Contains(item);
			}

			public int IndexOf(StartupProgram item) {
				return this.List.IndexOf(item);
			}

			/// <summary>
			/// The getter checks the range itself, while the setter relies on ArrayList to throw
			/// for a bad index.
			/// </summary>
			public StartupProgram this[int index] {
				get {
					if (index < 0 || index >= this.Count) {
						throw new ArgumentOutOfRangeException("index", index.ToString(), "Index out of range.");
					}
					return (StartupProgram) this.List[index];
				}
				set {
					this.List[index] = value;
					this.RaiseChanged();
				}
			}

			EventHandler changed;
			public event EventHandler Changed {
				// Synchronized accessors lock on this instance, so concurrent subscribers cannot
				// lose updates to the delegate.
				[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
				add {
					changed += value;
				}
				[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
				remove {
					changed -= value;
				}
			}

			public void RaiseChanged() {
				if (changed != null) {
					// The sender is the collection itself and the event arguments are null, so
					// handlers must not read from them.
					changed(this, null);
				}
			}

			public bool IsSynchronized {
				get { return this.List.IsSynchronized; }
			}

			public int Count {
				get { return this.List.Count; }
			}

			public object SyncRoot {
				// Returns the collection itself, even though IsSynchronized reports the inner
				// ArrayList, which is not synchronized.
				get { return this; }
			}

			/// <summary>
			/// The explicit IList members cast to StartupProgram, so an object of another type
			/// throws InvalidCastException, while null passes the cast.
			/// </summary>
			object System.Collections.IList.this[int index] {
				get {
					return this[index];
				}
				set {
					this[index] = (StartupProgram) value;
				}
			}

			void System.Collections.IList.Insert(int index, object value) {
				this.Insert(index, (StartupProgram) value);
			}

			void System.Collections.IList.Remove(object value) {
				this.Remove((StartupProgram) value);
			}

			bool System.Collections.IList.Contains(object value) {
				return this.Contains((StartupProgram) value);
			}

			/// <summary>
			/// Clears the items without raising Changed.
			/// </summary>
			public void Clear() {
				this.List.Clear();
			}

			int System.Collections.IList.IndexOf(object value) {
				return this.IndexOf((StartupProgram) value);
			}

			int System.Collections.IList.Add(object value) {
				return this.Add((StartupProgram) value);
			}

			public System.Collections.IEnumerator GetEnumerator() {
				return this.List.GetEnumerator();
			}

			public bool IsReadOnly {
				get { return this.List.IsReadOnly; }
			}

			public bool IsFixedSize {
				get { return this.List.IsFixedSize; }
			}
						
		}
		[Serializable]
		public class StartupProgramCollectionEditor : UITypeEditor {			

			/// <summary>
			/// Copies each program field by field into a new collection and hands that copy to the
			/// dialog. On OK the copy replaces the value; on Cancel, or when the context, provider
			/// or editor service is missing, the original object is returned untouched. Because the
			/// copies are built through setters, their serialization flags mark only the fields
			/// that differ from the defaults.
			/// </summary>
			public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {

				IWindowsFormsEditorService edSvc = null;

				
				if(context != null && context.Instance != null && provider != null ) {
					edSvc = (IWindowsFormsEditorService) provider.GetService(typeof(IWindowsFormsEditorService));
					if(edSvc != null) {
						//Don't modify the original collection, because if it was canceled, then the original collection gets modified anyway
						StartupPrograms dialog = new StartupPrograms();
						dialog.Value = new StartupProgramCollection();
						foreach (StartupProgram program in (StartupProgramCollection) value) {
							StartupProgram copy = new StartupProgram();
							copy.Enabled = program.Enabled;
							copy.Key = program.Key;
							copy.Name = program.Name;
							copy.Path = program.Path;
							dialog.Value.Add(copy);
						}

						if (edSvc.ShowDialog(dialog) == DialogResult.OK) {
							value = dialog.Value;
						}
						dialog.Dispose();
					}
				}

				return value;
			}


			/// <summary>
			/// Modal style makes the property grid show a (...) button that calls EditValue.
			/// </summary>
			public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) {
				return UITypeEditorEditStyle.Modal;
			}

			
		}
	}

	/// <summary>
	/// Edits the Value collection in place. Each list row holds a reference to its StartupProgram
	/// in Tag, and the property grid edits those same objects directly.
	/// </summary>
	class StartupPrograms : Cylerio.NETXP.Utility.Dialog {
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ImageList imageList1;
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Must be assigned before the dialog is shown, because the Load handler fills the list
		/// from it.
		/// </summary>
		public Startup.StartupProgramCollection Value;
		private Cylerio.NETXP.Controls.XPButton xpButton1;
		private Cylerio.NETXP.Controls.XPButton xpButton2;
		private Cylerio.NETXP.Controls.PropertyGrid propertyGrid1;
		private System.Windows.Forms.Label label2;

		public StartupPrograms() {
			InitializeComponent();
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing ) {
			if( disposing ) {
				if(components != null) {
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// This method is called by the designer - don't edit in the code editor.
		/// </summary>
		private void InitializeComponent() {
			this.components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(StartupPrograms));
			this.label1 = new System.Windows.Forms.Label();
			this.listView1 = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.xpButton1 = new Cylerio.NETXP.Controls.XPButton();
			this.xpButton2 = new Cylerio.NETXP.Controls.XPButton();
			this.propertyGrid1 = new Cylerio.NETXP.Controls.PropertyGrid();
			this.label2 = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// OKBtn
			// 
			this.OKBtn.Location = new System.Drawing.Point(482, 376);
			this.OKBtn.Name = "OKBtn";
			this.OKBtn.TabIndex = 6;
			// 
			// CancelBtn
			// 
			this.CancelBtn.Location = new System.Drawing.Point(576, 376);
			this.CancelBtn.Name = "CancelBtn";
			this.CancelBtn.TabIndex = 7;
			// 
			// label1
			// 
			this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label1.Location = new System.Drawing.Point(8, 8);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(136, 23);
			this.label1.TabIndex = 0;
			this.label1.Text = "Startup Programs:";
			// 
			// listView1
			// 
			this.listView1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																						this.columnHeader1,
																						this.columnHeader2,
																						this.columnHeader3});
			this.listView1.FullRowSelect = true;
			this.listView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.listView1.LargeImageList = this.imageList1;
			this.listView1.Location = new System.Drawing.Point(8, 32);
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(424, 336);
			this.listView1.SmallImageList = this.imageList1;
			this.listView1.TabIndex = 2;
			this.listView1.View = System.Windows.Forms.View.Details;
			this.listView1.SelectedIndexChanged += new System.EventHandler(this.listView1_SelectedIndexChanged);
			// 
			// columnHeader1
			// 
			this.columnHeader1.Text = "Alias";
			this.columnHeader1.Width = 120;
			// 
			// columnHeader2
			// 
			this.columnHeader2.Text = "Key";
			this.columnHeader2.Width = 100;
			// 
			// columnHeader3
			// 
			this.columnHeader3.Text = "Path";
			this.columnHeader3.Width = 160;
			// 
			// imageList1
			// 
			this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// xpButton1
			// 
			this.xpButton1.Anchor = (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left);
			this.xpButton1.Image = ((System.Drawing.Image)(resources.GetObject("xpButton1.Image")));
			this.xpButton1.Location = new System.Drawing.Point(8, 376);
			this.xpButton1.Name = "xpButton1";
			this.xpButton1.Size = new System.Drawing.Size(96, 23);
			this.xpButton1.TabIndex = 4;
			this.xpButton1.Text = "&Add";
			this.xpButton1.Click += new System.EventHandler(this.xpButton1_Click);
			// 
			// xpButton2
			// 
			this.xpButton2.Anchor = (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left);
			this.xpButton2.Enabled = false;
			this.xpButton2.Image = ((System.Drawing.Image)(resources.GetObject("xpButton2.Image")));
			this.xpButton2.Location = new System.Drawing.Point(112, 376);
			this.xpButton2.Name = "xpButton2";
			this.xpButton2.Size = new System.Drawing.Size(96, 23);
			this.xpButton2.TabIndex = 5;
			this.xpButton2.Text = "&Remove";
			this.xpButton2.Click += new System.EventHandler(this.xpButton2_Click);
			// 
			// propertyGrid1
			// 
			this.propertyGrid1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.propertyGrid1.CommandsVisibleIfAvailable = true;
			this.propertyGrid1.LargeButtons = false;
			this.propertyGrid1.LineColor = System.Drawing.SystemColors.Control;
			this.propertyGrid1.Location = new System.Drawing.Point(440, 32);
			this.propertyGrid1.Name = "propertyGrid1";
			this.propertyGrid1.Size = new System.Drawing.Size(224, 336);
			this.propertyGrid1.TabIndex = 3;
			this.propertyGrid1.Text = "propertyGrid1";
			this.propertyGrid1.ViewBackColor = System.Drawing.SystemColors.Window;
			this.propertyGrid1.ViewForeColor = System.Drawing.SystemColors.WindowText;
			this.propertyGrid1.PropertyValueChanged += new System.Windows.Forms.PropertyValueChangedEventHandler(this.propertyGrid1_PropertyValueChanged);
			// 
			// label2
			// 
			this.label2.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
			this.label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label2.Location = new System.Drawing.Point(440, 8);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(136, 23);
			this.label2.TabIndex = 1;
			this.label2.Text = "Selected Program:";
			// 
			// StartupPrograms
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(674, 408);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.propertyGrid1);
			this.Controls.Add(this.xpButton2);
			this.Controls.Add(this.xpButton1);
			this.Controls.Add(this.listView1);
			this.Controls.Add(this.label1);
			this.Name = "StartupPrograms";
			this.Text = "Startup Programs";
			this.Load += new System.EventHandler(this.StartupPrograms_Load);
			this.Controls.SetChildIndex(this.label1, 0);
			this.Controls.SetChildIndex(this.listView1, 0);
			this.Controls.SetChildIndex(this.xpButton1, 0);
			this.Controls.SetChildIndex(this.OKBtn, 0);
			this.Controls.SetChildIndex(this.CancelBtn, 0);
			this.Controls.SetChildIndex(this.xpButton2, 0);
			this.Controls.SetChildIndex(this.propertyGrid1, 0);
			this.Controls.SetChildIndex(this.label2, 0);
			this.ResumeLayout(false);

		}

		/// <summary>
		/// Image index 0 marks an enabled program and index 1 a disabled one; the same mapping is
		/// used when rows are refreshed or added.
		/// </summary>
		void Repopulate() {
			listView1.Items.Clear();
			foreach (Startup.StartupProgram prog in this.Value) {
				ListViewItem item = new ListViewItem();
				item.Text = prog.Name;
				item.SubItems.Add(prog.Key.ToString());
				item.SubItems.Add(prog.Path);
				item.ImageIndex = prog.Enabled ? 0 : 1;
				item.Tag = prog;
				listView1.Items.Add(item);
			}
		}

		private void StartupPrograms_Load(object sender, System.EventArgs e) {
			Repopulate();
		}

		/// <summary>
		/// Every selected program goes to the grid together, so a single edit applies to all of
		/// them. The Remove button is enabled only while something is selected.
		/// </summary>
		private void listView1_SelectedIndexChanged(object sender, System.EventArgs e) {
			this.xpButton2.Enabled = false;
			this.propertyGrid1.SelectedObjects = null;
			this.propertyGrid1.SelectedObject = null;
			if (this.listView1.SelectedIndices != null && this.listView1.SelectedIndices.Count > 0) {
				this.xpButton2.Enabled = true;
				object[] selection = new object[this.listView1.SelectedIndices.Count];
				for (int i=0; i < this.listView1.SelectedIndices.Count; i++) {
					selection[i] = this.listView1.SelectedItems[i].Tag;
				}
				this.propertyGrid1.SelectedObjects = selection;
			}
		}

		/// <summary>
		/// After a grid edit, finds each selected row whose Tag is one of the edited objects, by
		/// reference, and refreshes its text and icon from that object.
		/// </summary>
		private void propertyGrid1_PropertyValueChanged(object s, System.Windows.Forms.PropertyValueChangedEventArgs e) {
			foreach (ListViewItem item in this.listView1.SelectedItems) {
				foreach (object prog in this.propertyGrid1.SelectedObjects) {
					if (item.Tag == prog) {
						item.Text = ((Startup.StartupProgram)prog).Name;
						item.SubItems[1].Text = ((Startup.StartupProgram)prog).Key.ToString();
						item.SubItems[2].Text = ((Startup.StartupProgram)prog).Path;
						item.ImageIndex = ((Startup.StartupProgram)prog).Enabled ? 0 : 1;
					}
				}
			}
		}

		/// <summary>
		/// The name suffix is the index returned by Add. With three existing entries, the new one
		/// is named "New Item 3". Its Path stays null until it is edited.
		/// </summary>
		private void xpButton1_Click(object sender, System.EventArgs e) {
			Startup.StartupProgram prog = new Startup.StartupProgram();
			ListViewItem item = new ListViewItem();
			prog.Name = "New Item ";
			prog.Name += Value.Add(prog).ToString();
			item.Text = prog.Name;
			item.SubItems.Add(prog.Key.ToString());
			item.SubItems.Add(prog.Path);
			item.ImageIndex = prog.Enabled ? 0 : 1;
			item.Tag = prog;
			this.listView1.Items.Add(item);
		}

		/// <summary>
		/// Removes the programs from Value by reference first, then drops the rows. Because
		/// removing a row shifts the selection, the loop always removes the first selected index
		/// until none are left.
		/// </summary>
		private void xpButton2_Click(object sender, System.EventArgs e) {			
			foreach (ListViewItem item in this.listView1.SelectedItems) {
				Value.Remove((Startup.StartupProgram)item.Tag);	
			}
			while (this.listView1.SelectedItems.Count > 0) {
				this.listView1.Items.RemoveAt(this.listView1.SelectedIndices[0]);
			}
		}
	}
}
