namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Specifies the AllocationCounter type used when a new AllocationCounter is constructed
	/// </summary>
	[System.Reflection.Obfuscation(Feature="renaming")]
	[AutoEnumConvertAttribute()]
	internal enum CounterType
	{
		/// <summary>
		/// New AllocationCounter is a CounterBrush
		/// </summary>
		Brush,
		/// <summary>
		/// New AllocationCounter is a CounterPen
		/// </summary>
		Pen
	};
}
