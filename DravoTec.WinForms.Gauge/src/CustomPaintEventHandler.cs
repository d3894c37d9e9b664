using System;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Delegate to represent the method for custom painting
	/// </summary>
	[System.Reflection.Obfuscation(Feature="renaming")]
	public delegate void CustomPaintEventHandler(object sender, CustomPaintEventArgs e);
}
