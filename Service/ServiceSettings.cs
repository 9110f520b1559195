namespace Cylerio.XMark.Engine
{
	/// <summary>
	/// The service's settings, which XMHost reads from Data\ServiceSettings.xml; the defaults
	/// stand when the file is missing.
	/// </summary>
	public class ServiceSettings
	{
		public bool ShowNotifications = true;
	}
}
