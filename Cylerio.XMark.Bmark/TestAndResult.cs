namespace  Cylerio.XMark.Bmark
{
	// A class to be sorted on output, which contains the test
	// and the result from running that test multiple times
	public class TestAndResult
	{
		/// <summary>
		/// Benchmark test whose repeated runs produced Result below.
		/// </summary>
		public Cylerio.XMark.Plugins.ITest Test ;
		/// <summary>
		/// Combined score from running Test multiple times.
		/// </summary>
		public double Result ;
	}
}
