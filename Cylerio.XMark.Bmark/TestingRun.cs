using System;

namespace Cylerio.XMark.Bmark
{
	internal partial class Testing
	{
		/// <summary>
		/// Each test runs Runs times, Duration seconds each; its result is the mean of the runs.
		/// </summary>
		private const int Runs = 3, Duration = 2;

		/// <summary>
		/// Runs curtest in the background while the page shows its progress and status; sum
		/// totals the runs, mean is their average, or 0 when the user cancels. A run that throws counts
		/// 0 and becomes the test's error.
		/// </summary>
		private void DoRunTest(ref double mean, ref double sum)
		{
			for (int i = 0; i < Runs; i++)
			{
				TestFinished = false;
				TestResult = 0;
				TestException = null;
				RunDelegate run = new RunDelegate(curtest.Run);
				IAsyncResult ar = run.BeginInvoke(Duration, new AsyncCallback(TestRunCallback), null);
				while (!TestFinished)
				{
					if (WaitForTest(i * 100 / Runs, 100 / Runs, run, ar, ref sum))
					{
						mean = sum;
						return;
					}
				}
				CheckExceptions();
				sum += TestResult;
			}
			mean = sum / Runs;
		}
	}
}
