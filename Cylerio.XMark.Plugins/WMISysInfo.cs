/*
 * Exposes one WMI class as a system-information plugin: WMISysInfo holds the class name and
 * display texts, and each WMIInstance holds one object of that class with a filtered list of its
 * property values. Create must run first to set the class name. LoadInstances then opens the
 * class, enumerates its objects, and for each one fills mc, mo and keyField before calling
 * LoadProperties. LoadProperties builds three string collections indexed alike, and the lookups
 * search the name list to read the other two. The key field either comes from Create or is looked
 * up through WMI.FindKeyProperty on the first load.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Management;

namespace Cylerio.XMark.Plugins
{
    /// <summary>
    /// Readers such as GetPropertyValue and Properties work only after LoadProperties has run;
    /// before that the collections are null.
    /// </summary>
    public class WMIInstance : MarshalByRefObject, ISysInfoInstance
    {
        internal ManagementObject mo;

        internal ManagementClass mc;

        /// <summary>
        /// properties, values and descriptions are parallel: position i in each refers to the same
        /// property.
        /// </summary>
        internal StringCollection properties;

        internal string[] propertyArray;

        internal StringCollection values;

        internal StringCollection descriptions;

        /// <summary>
        /// Null means the key property is looked up from the class on the first load.
        /// </summary>
        internal string keyField = null;

        /// <summary>
        /// Linear, case-sensitive search by name that skips null entries; it lets the description
        /// lookup index by name only after the name is known to exist.
        /// </summary>
        private bool ContainsProperty(PropertyDataCollection pdc, string name)
        {
            foreach (PropertyData item in pdc)
            {
                if (item != null && item.Name.Equals(name))
                {
                    return true;
                }
            }
            return false;
        }

        private bool ContainsQualifier(QualifierDataCollection qdc, string name)
        {
            foreach (QualifierData item in qdc)
            {
                if (item != null && item.Name.Equals(name))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// mo.Get refreshes the object from WMI before reading, so each call reflects current
        /// values.
        /// </summary>
        public void LoadProperties()
        {
            if (keyField == null)
            {
                keyField = WMI.FindKeyProperty(mc);
            }
            properties = new StringCollection();
            values = new StringCollection();
            descriptions = new StringCollection();
            mo.Get();
            foreach (PropertyData property in mo.Properties)
            {
                // Properties without a value are never listed.
                if (property.Value == null)
                {
                    continue;
                }
                try
                {
                    string propertyValue = WMI.GetPropertyValue(mc, property);
                    // Keeps a value that is non-empty, is not a class name, contains none of the
                    // device-ID fragments listed, is not Unknown or Other, does not repeat a value
                    // already kept, and does not come from SystemName, Tag, Sources or a name
                    // ending in DeviceID. The key field is kept regardless. E.g. of two properties
                    // both reading X, only the first is kept unless the second is the key.
                    if ((propertyValue.Length > 0 && !propertyValue.StartsWith("Win32_") && !propertyValue.StartsWith("CIM_") && propertyValue.IndexOf("PCI\\") == -1 && propertyValue.IndexOf("VEN_") == -1 && propertyValue.IndexOf("DEV_") == -1 && propertyValue.IndexOf("SUBSYS_") == -1 && propertyValue.IndexOf("REV_") == -1 && propertyValue.IndexOf("USB\\") == -1 && propertyValue.IndexOf("VID_") == -1 && propertyValue.IndexOf("PID_") == -1 && !propertyValue.Equals("Unknown") && !propertyValue.Equals("Other") && !values.Contains(propertyValue) && !property.Name.Equals("SystemName") && !property.Name.Equals("Tag") && !property.Name.EndsWith("DeviceID") && !property.Name.Equals("Sources")) || keyField.Equals(property.Name))
                    {
                        properties.Add(property.Name);
                        values.Add(propertyValue);
                        try
                        {
                            // Each kept property gets exactly one description entry, either the
                            // class's Description qualifier or an empty string, so the three
                            // collections stay aligned.
                            if (mc != null && mc.Properties != null && mc.Properties.Count > 0 && ContainsProperty(mc.Properties, property.Name) && mc.Properties[property.Name].Qualifiers != null && mc.Properties[property.Name].Qualifiers.Count > 0 && ContainsQualifier(mc.Properties[property.Name].Qualifiers, "Description") && mc.Properties[property.Name].Qualifiers["Description"].Value != null)
                            {
                                descriptions.Add(mc.Properties[property.Name].Qualifiers["Description"].Value.ToString());
                            }
                            else
                            {
                                descriptions.Add("");
                            }
                        }
                        catch (Exception)
                        {
                            descriptions.Add("");
                        }
                    }
                }
                catch (Exception)
                {
                    // A property whose value cannot be read is left out, and its name is also
                    // dropped if it was already recorded.
                    try
                    {
                        if (properties.Contains(property.Name))
                        {
                            properties.Remove(property.Name);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            // Snapshot of the names in load order, returned by Properties.
            propertyArray = new string[properties.Count];
            int index = 0;
            foreach (string name in properties)
            {
                propertyArray[index] = name;
                index++;
            }
        }

        /// <summary>
        /// Returns an empty string for any name that LoadProperties did not keep, including
        /// filtered-out properties.
        /// </summary>
        public string GetPropertyValue(string property)
        {
            if (properties.IndexOf(property) == -1)
            {
                return "";
            }
            return values[properties.IndexOf(property)];
        }

        public string GetPropertyDescription(string property)
        {
            if (properties.IndexOf(property) == -1)
            {
                return "";
            }
            return descriptions[properties.IndexOf(property)];
        }

        /// <summary>
        /// Prefers the key field's value, then the value of the key property found on the class,
        /// then the literal Unknown; e.g. when Create named a key that was filtered out or empty,
        /// the class's own key is tried next.
        /// </summary>
        public string Descriptor
        {
            get
            {
                if (GetPropertyValue(keyField).Length > 0)
                {
                    return GetPropertyValue(keyField);
                }
                if (GetPropertyValue(WMI.FindKeyProperty(mc)).Length > 0)
                {
                    return GetPropertyValue(WMI.FindKeyProperty(mc));
                }
                return "Unknown";
            }
        }

        /// <summary>
        /// The class's Description qualifier with Win32_ removed; any failure, such as a missing
        /// qualifier, yields an empty string.
        /// </summary>
        public string Description
        {
            get
            {
                try
                {
                    return mc.Qualifiers["Description"].Value.ToString().Replace("Win32_", "");
                }
                catch (Exception)
                {
                    return "";
                }
            }
        }

        public string[] Properties => propertyArray;

        public override object InitializeLifetimeService()
        {
            return null;
        }
    }

    /// <summary>
    /// Plugin wrapper around one WMI class; it has no custom settings, so the settings members
    /// either return null or throw NotImplementedException.
    /// </summary>
    public class WMISysInfo : MarshalByRefObject, ISysInfo, IPlugin
    {
        private ManagementClass mc = null;

        private string displayName;

        private string category;

        private string subCategory;

        private string description;

        private string className;

        private string keyField;

        private ArrayList instances;

        private ISysInfoInstance[] instanceArray;

        private PluginInfo plgInfo;

        public string DisplayName => displayName;

        public string Category => category;

        public string SubCategory => subCategory;

        /// <summary>
        /// Opens a separate ManagementClass on every read, with a 30-second timeout and amended
        /// qualifiers, and caches the text in description; an empty string is returned and stored
        /// when the class or the qualifier is unavailable.
        /// </summary>
        public string Description
        {
            get
            {
                try
                {
                    ManagementNamedValueCollection context = new ManagementNamedValueCollection();
                    context.Add("LocalOnly", false);
                    context.Add("IncludeQualifiers", true);
                    context.Add("ExcludeSystemProperties", false);
                    context.Add("IncludeClassOrigin", true);
                    ObjectGetOptions options = new ObjectGetOptions(context, new TimeSpan(0, 0, 0, 30), true);
                    using (ManagementClass descClass = new ManagementClass(className, options))
                        description = descClass.Qualifiers["Description"].Value.ToString().Replace("Win32_", "");
                }
                catch (Exception)
                {
                    description = "";
                }
                return description;
            }
        }

        public ISysInfoInstance[] Instances => instanceArray;

        /// <summary>
        /// Disposes the class from the previous load before opening a new one, so repeated calls
        /// rebuild Instances from scratch.
        /// </summary>
        public void LoadInstances()
        {
            if (mc != null)
            {
                ((Component)mc).Dispose();
                mc = null;
            }
            instances = new ArrayList();
            ManagementNamedValueCollection context = new ManagementNamedValueCollection();
            context.Add("LocalOnly", false);
            context.Add("IncludeQualifiers", true);
            context.Add("ExcludeSystemProperties", false);
            context.Add("IncludeClassOrigin", true);
            ObjectGetOptions options = new ObjectGetOptions(context, new TimeSpan(0, 0, 0, 30), true);
            EnumerationOptions enumOptions = new EnumerationOptions();
            try
            {
                enumOptions.UseAmendedQualifiers = true;
                mc = new ManagementClass(className, options);
                if (mc != null)
                {
                    // An object whose properties fail to load is skipped; a failure while opening
                    // the class or enumerating ends the loop and keeps whatever was already added.
                    foreach (ManagementObject managementObject in mc.GetInstances(enumOptions))
                    {
                        if (managementObject == null)
                        {
                            continue;
                        }
                        try
                        {
                            WMIInstance instance = new WMIInstance();
                            instance.mc = mc;
                            instance.mo = managementObject;
                            instance.keyField = keyField;
                            instance.LoadProperties();
                            instances.Add(instance);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            // Built even after a failure, so after LoadInstances Instances is an empty array
            // rather than null when nothing loaded.
            instanceArray = new WMIInstance[instances.Count];
            for (int i = 0; i < instances.Count; i++)
            {
                instanceArray[i] = (ISysInfoInstance)instances[i];
            }
        }

        /// <summary>
        /// Reading returns null; writing, like LoadSettings and SaveSettings, throws
        /// NotImplementedException, so hosts must not call these.
        /// </summary>
        public object Settings
        {
            get
            {
                return null;
            }
            set
            {
                throw new NotImplementedException("This plugin does not implement custom settings.");
            }
        }

        public void SetPluginInfo(PluginInfo info)
        {
            plgInfo = info;
        }

        public void GetPluginInfo(out PluginInfo info)
        {
            info = plgInfo;
        }

        public void LoadSettings()
        {
            throw new NotImplementedException("This plugin does not implement custom settings.");
        }

        public void SaveSettings()
        {
            throw new NotImplementedException("This plugin does not implement custom settings.");
        }

        /// <summary>
        /// Leaves keyField unchanged; while it is still null, LoadProperties finds the key property
        /// from the class.
        /// </summary>
        public void Create(string displayName, string category, string subCategory, string className)
        {
            this.category = category;
            this.className = className;
            this.displayName = displayName;
            this.subCategory = subCategory;
        }

        /// <summary>
        /// Names the property that each instance uses for its Descriptor and that the filter always
        /// keeps.
        /// </summary>
        public void Create(string displayName, string category, string subCategory, string className, string keyField)
        {
            this.category = category;
            this.className = className;
            this.displayName = displayName;
            this.subCategory = subCategory;
            this.keyField = keyField;
        }

        public override object InitializeLifetimeService()
        {
            return null;
        }
    }
}
