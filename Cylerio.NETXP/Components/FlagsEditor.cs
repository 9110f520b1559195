using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace Cylerio.NETXP.Components
{
	/// <summary>
	/// Edits a [Flags] enum property in the property grid as a drop-down list with one check box
	/// for each named non-zero value; on closing, the value holds the bits of the checked boxes.
	/// </summary>
	public class FlagsEditor : UITypeEditor
	{
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.DropDown;
		}

		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			IWindowsFormsEditorService edSvc = provider == null ? null : (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
			if (edSvc == null || value == null)
				return value;

			Type type = value.GetType();
			long bits = Convert.ToInt64(value);
			CheckedListBox list = new CheckedListBox();
			list.CheckOnClick = true;
			list.BorderStyle = BorderStyle.None;
			foreach (object flag in Enum.GetValues(type))
			{
				long f = Convert.ToInt64(flag);
				if (f != 0)
					list.Items.Add(flag, (bits & f) == f);
			}
			list.Height = Math.Min(list.Items.Count, 12) * list.ItemHeight + 4;
			edSvc.DropDownControl(list);

			long result = 0;
			foreach (object flag in list.CheckedItems)
				result |= Convert.ToInt64(flag);
			list.Dispose();
			return Enum.ToObject(type, result);
		}
	}
}
