using System;
using System.Management;

namespace Cylerio.XMark.Plugins
{
    /// <summary>
    /// Reads a management class's key property and shows property values as text.
    /// </summary>
    public class WMI
    {
        private WMI()
        {
        }

        /// <summary>
        /// The name of the first property that carries the Key qualifier, or an empty string.
        /// </summary>
        public static string FindKeyProperty(ManagementClass mc)
        {
            foreach (PropertyData property in mc.Properties)
            {
                foreach (QualifierData qualifier in property.Qualifiers)
                {
                    if (qualifier.Name.Equals("key", StringComparison.OrdinalIgnoreCase))
                    {
                        return property.Name;
                    }
                }
            }
            return "";
        }

        /// <summary>
        /// An array's items are joined by commas; a code that the class's ValueMap and Values
        /// qualifiers name is shown by that name, a date as a local date and time.
        /// </summary>
        public static string GetPropertyValue(ManagementClass mc, PropertyData property)
        {
            Array items = property.Value as Array ?? new object[] { property.Value };
            string[] texts = new string[items.Length];
            for (int i = 0; i < items.Length; i++)
            {
                texts[i] = ValueText(mc, property, items.GetValue(i));
            }
            return String.Join(", ", texts);
        }

        private static string ValueText(ManagementClass mc, PropertyData property, object value)
        {
            if (property.Type == CimType.DateTime)
            {
                return ManagementDateTimeConverter.ToDateTime(value.ToString()).ToString();
            }
            try
            {
                QualifierDataCollection qualifiers = mc.Properties[property.Name].Qualifiers;
                string[] names = (string[])qualifiers["Values"].Value;
                int index;
                try
                {
                    index = Array.IndexOf((string[])qualifiers["ValueMap"].Value, value.ToString());
                }
                catch (ManagementException)
                {
                    index = Convert.ToInt32(value);
                }
                if (index >= 0 && index < names.Length)
                {
                    return names[index];
                }
            }
            catch (Exception)
            {
            }
            return value.ToString();
        }
    }
}
