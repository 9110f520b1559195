using System.Xml.Serialization;
using System.ComponentModel;
using System.Data;

namespace Cylerio.XMark.Diag
{
	public class DiagSettings
	{
		private int _stresstestduration = 1;
		/// <summary>
		/// Set once the value first changes and never cleared. XmlSerializer asks
		/// ShouldSerializeStressTestDuration, so an untouched duration is left out of the file and
		/// reloads as 1. FromRow sets the value through the property, so it sets the flag too.
		/// </summary>
		private bool shouldSerializeStressTestDuration=false;
		[Category("Diagnostic Test Settings")]
		[Description("The length of time (in minutes) that each stress test takes to complete.")]
		[DefaultValue(1)]
		public int StressTestDuration
		{
			get { return _stresstestduration; } 
			set { if( value!=_stresstestduration) {shouldSerializeStressTestDuration=true;} _stresstestduration = value;}
		}
		public bool ShouldSerializeStressTestDuration()
		{
			return shouldSerializeStressTestDuration;
		}

		public DiagSettings()
		{
		}

		public object[] GetAsRow()
		{
			object[] row = new object[1];
			row[0] = this._stresstestduration;
			return row;
		}

		public void FromRow(DataRow r)
		{
			this.StressTestDuration = (int)r["StressTestDuration"];
		}
	}
}
