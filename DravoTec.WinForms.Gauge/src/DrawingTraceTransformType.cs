namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Chooses whether trace drawing resets the Graphics transform to identity or keeps the current
	/// matrix.
	/// </summary>
	internal enum DrawingTraceTransformType
	{
		/// <summary>
		/// Graphics Transformation is processed in a traceDrawing with an Identity Matrix
		/// </summary>
		UseIdentity,
		/// <summary>
		/// Graphics Transformation is processed in a traceDrawing with the current Matrix
		/// </summary>
		UseCurrent
	}
}
