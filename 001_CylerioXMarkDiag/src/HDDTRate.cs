using System.Windows.Forms;
using Cylerio.XMark.Plugins;
using Cylerio.XMark.Win32;


namespace Cylerio.XMark.Diag
{
	public class HDDTRate:IDiagTest
	{
		PluginInfo plgInfo;
		DiagTestInfo testInfo;

		public HDDTRate()
		{
			// testInfo is a field, not a property, so its members can be assigned here directly
			// even if DiagTestInfo is a struct; the values are fixed for every instance.
			this.testInfo.Category = "Hard Drive";
			this.testInfo.Name = "Transfer Rate";
			this.testInfo.Description = "This test allows you to optimize your hard drive for peak transfer rate.";

		}

		#region IDiagTest Members

		public void Run()
		{
			HDDTRateFrm frm = new HDDTRateFrm();
			// Blocks until the user closes the dialog.
			frm.ShowDialog();

		}

		public DiagTestInfo TestInfo
		{
			get
			{
				return this.testInfo;
			}
		
		}

		/// <summary>
		/// This test has no settings; assigned values are discarded.
		/// </summary>
		public object Settings
		{
			get
			{
				return null;
			}
			set
			{
			}
		}

		public void LoadSettings()
		{
		}

		#endregion
		#region IPlugin Members

		public void SetPluginInfo(PluginInfo info)
		{
			this.plgInfo = info;
		}

		public void GetPluginInfo(out PluginInfo info)
		{
			info = this.plgInfo;
		}

		public void SaveSettings()
		{
		}

		#endregion
	}
}
