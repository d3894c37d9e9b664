namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Enumeration representing the drawing status for a particular object.
	/// </summary>
	[System.Reflection.Obfuscation(Feature="renaming")]
	internal enum DrawingStatus
	{
		/// <summary>
		/// Indicates to a drawing loop that the object to be drawn has not 
		/// been drawn.
		/// </summary>
		NeverDrawn,
		/// <summary>
		/// Indicates to a drawing loop that the object to be drawn is currently 
		/// being drawn.
		/// </summary>
		BeingDrawn,
		/// <summary>
		/// Indicates to a drawing loop that the object to be drawn has already 
		/// been drawn.
		/// </summary>
		PreviouslyDrawn
	}
}
