using System;

namespace Cylerio.XMark.TuneUp
{
	/// <summary>
	/// A preset's Preset.xml: its name (also its folder's under Tune\Presets), description and
	/// the date it was saved.
	/// </summary>
	public class PresetDesc
	{
		public string Name;
		public string Description;
		public DateTime Date;
	}
}
