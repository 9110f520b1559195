using System;
using System.Diagnostics;
using Cylerio.XMark.Plugins;

namespace Cylerio.XMark.Processor
{
	/// <summary>
	/// Processor test: integer arithmetic in a loop for the given number of seconds, in the
	/// service; the result is the operations per second.
	/// </summary>
	public class IntegerMath : MarshalByRefObject, IPlugin, ITest
	{
		private PluginInfo plgInfo;
		private TestErrorCollection errors = new TestErrorCollection();
		private volatile int progress;
		private volatile string status;
		private volatile bool cancelled;
		private int sink;

		/// <summary>
		/// Returns null so the remoting process/domain/plugin will not timeout.
		/// </summary>
		public override object InitializeLifetimeService()
		{
			return null;
		}

		#region ITest Members

		public TestInfo Info
		{
			get
			{
				TestInfo info;
				info.Category = "Processor";
				info.Name = "Integer Math";
				info.Unit = "operations/s";
				return info;
			}
		}

		public TestErrorCollection TestErrors
		{
			get{return errors;}
		}

		/// <summary>
		/// Percent of the duration run so far.
		/// </summary>
		public int Progress
		{
			get{return progress;}
		}

		/// <summary>
		/// What the test does while it runs; null when it does not run.
		/// </summary>
		public string Status
		{
			get{return status;}
		}

		/// <summary>
		/// Ends a running Run at its next round; that run returns 0.
		/// </summary>
		public void Cancel()
		{
			cancelled = true;
		}

		/// <summary>
		/// Adds, multiplies, divides and shifts integers for duration seconds, in rounds of five
		/// operations, and returns how many it did each second.
		/// </summary>
		public double Run(int duration)
		{
			cancelled = false;
			progress = 0;
			status = "Running integer arithmetic...";
			Stopwatch watch = Stopwatch.StartNew();
			long ms = duration * 1000L, ops = 0;
			int a = 1, b = 7;
			while (!cancelled && watch.ElapsedMilliseconds < ms)
			{
				for (int i = 0; i < 100000; i++)
				{
					a = a * 31 + b;
					b = (b ^ (a >> 3)) / 3 + i;
				}
				ops += 500000;
				progress = (int)Math.Min(100, watch.ElapsedMilliseconds * 100 / ms);
			}
			sink = a + b;
			status = null;
			return cancelled ? 0 : ops / watch.Elapsed.TotalSeconds;
		}

		#endregion

		#region IPlugin Members

		/// <summary>
		/// The test has no settings.
		/// </summary>
		public object Settings
		{
			get{return null;}
			set{}
		}

		public void SaveSettings()
		{
		}

		public void LoadSettings()
		{
		}

		public void SetPluginInfo(PluginInfo info)
		{
			plgInfo = info;
		}

		public void GetPluginInfo(out PluginInfo info)
		{
			info = plgInfo;
		}

		#endregion
	}
}
