using System;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Specifies mode for AntialiasingMode property
	/// </summary>
#if !SILVERLIGHT
	[Serializable]
#endif
	[Flags]
public enum AntialiasingModes
	{
		/// <summary>
		/// Specify no AntialiasingMode
		/// </summary>
		None = 0,
		/// <summary>
		/// Specify Text AntialiasingMode
		/// </summary>
		Text = 1,
		/// <summary>
		/// Specify Graphic AntialiasingMode
		/// </summary>
		Graphic = 2,
		/// <summary>
		/// Specify Text and Graphic AntialiasingMode
		/// </summary>
		All = Text | Graphic
	}
}
