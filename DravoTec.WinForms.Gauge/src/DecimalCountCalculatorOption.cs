namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Specifies how we want the calculation of the decimals
	/// </summary>
	[System.Reflection.Obfuscation(Feature="renaming")]
	internal enum DecimalCountCalculatorOption
	{
		/// <summary>
		/// Decimals are determined with the Number of Zero after the comma
		/// </summary>
		CountZeroOnly,
		/// <summary>
		///  Decimals are determined with the Number of digits even zero ones, after the comma
		/// </summary>
		CountAll
	};
}
