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
		/// Runs curtest in the background while the page shows its progress and status; result
		/// sums the runs, res is their mean, or 0 when the user cancels. A run that throws counts
		/// 0 and becomes the test's error.
		/// </summary>
		private void DoRunTest(ref double res, ref double result)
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
					if (WaitForTest(i * 100 / Runs, 100 / Runs, run, ar, ref result))
					{
						res = result;
						return;
					}
				}
				CheckExceptions();
				result += TestResult;
			}
			res = result / Runs;
		}
	}
}
