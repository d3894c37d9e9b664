namespace DravoTec.WinForms.Gauge.VectorialEngine.Diagnostics
{
	/// <summary>
	/// Uses the base tracing unchanged.
	/// </summary>
	internal sealed class LinearBrushTraceWriter : BrushTraceWriter
	{
		VectorialLinearBrush m_brush;

		public LinearBrushTraceWriter(VectorialLinearBrush brush) : base(brush)
		{
			m_brush = brush;
		}
		
		// Do not override ConsoleTrace, because there is no additional log information
	}
}
