using System.Diagnostics;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Debug checks for code paths that valid input never reaches.
	/// </summary>
	internal static class Assert
	{
		/// <summary>
		/// Marks a branch that no valid value reaches, such as the default case of a switch that
		/// already lists every enum member. Debug builds report it; release builds go on.
		/// </summary>
		[Conditional("DEBUG")]
		public static void Unreachable()
		{
			Debug.Fail("Unreachable code was reached.");
		}
	}
}
