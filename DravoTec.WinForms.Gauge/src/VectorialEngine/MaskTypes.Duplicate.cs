// Second copy of MaskTypes, moved here from Mask.cs. The live MaskTypes is in MaskTypes.cs;
// this file is left out of the build in the project file.
using System;
using System.Reflection;

namespace DravoTec.WinForms.Gauge.VectorialEngine
{
	[Flags()]
	[Obfuscation(Exclude=true)]
	internal enum MaskTypes
	{
		/// <summary>
		/// Flags values, so one shape can carry several mask types combined with OR.
		/// </summary>
		Color			= 1,
		Hot				= 2,
		Selected		= 4,
		MouseOver		= 8,
		MouseDown		= 16,
		Disabled		= 32,
		MouseSelected	= 64,
		IsOn			= 128,
		IsOff			= 256,
	}
}
