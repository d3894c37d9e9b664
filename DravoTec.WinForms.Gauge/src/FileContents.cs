using System;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Describe what is contained into the .gfx file
	/// </summary>
	[Flags]
	[System.Reflection.Obfuscation(Feature="renaming")]
	internal enum FileContents
	{
		/// <summary>
		/// .gfx file contains appearance
		/// </summary>
		Appearance = 0x1,
		/// <summary>
		/// .gfx file contains data
		/// </summary>
		Data = 0x2,
		/// <summary>
		/// .gfx file contains file meta information
		/// </summary>
		MetaInformation = 0x4,
		/// <summary>
		/// .gfx file contains the undo stack
		/// </summary>
		UndoStack = 0x8,
		/// <summary>
		/// .gfx file is a template file
		/// </summary>
		Template = Appearance,
		/// <summary>
		/// .gfx file constains an appearance, a data, and a metainformation
		/// </summary>
		Default = Appearance | Data | MetaInformation,
		/// <summary>
		/// .gfx file contains an appearance, a data and a metainformation
		/// </summary>
		All = Default
	}
}
