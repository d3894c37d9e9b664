using System;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Specifies the mapping for segments generation
	/// </summary>
#if !SILVERLIGHT
	[Serializable]
#endif
public enum DigitalMappingType
	{
		/// <summary>
		/// Seven segments mapping. Generates 7 segments and 1 point. Can display from 0 to F
		/// </summary>
		SevenSegments = 1,
		/// <summary>
		/// Fourteen segments mapping. Generates 14 segments and 1 point. Can display from 0 to Z
		/// </summary>
		FourteenSegments = 2,
		/// <summary>
		/// Led segments mapping. Generates 21 segments and 1 point. Can display from 0 to 9
		/// </summary>
		Led = 3
	}
}
