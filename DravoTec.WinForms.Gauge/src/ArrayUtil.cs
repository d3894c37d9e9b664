namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Index arithmetic helpers.
	/// </summary>
	internal static class ArrayUtil
	{
		/// <summary>
		/// Adds two indexes or levels, throwing OverflowException instead of wrapping around.
		/// </summary>
		public static int CheckedAdd(int a, int b)
		{
			return checked(a + b);
		}
	}
}
