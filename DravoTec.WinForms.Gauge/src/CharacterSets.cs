using System;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Specifies Character sets combination
	/// </summary>
#if !SILVERLIGHT
	[Serializable]
#endif
	[Flags]
public enum CharacterSets
	{
		/// <summary>
		/// None Character set
		/// </summary>
		None = 0,
		/// <summary>
		/// Digit character set
		/// </summary>
		DigitCharacter = 1,
		/// <summary>
		/// Non digit lower case character set
		/// </summary>
		NonDigitLowerCaseCharacter = 2,
		/// <summary>
		/// Non digit upper case character set
		/// </summary>
		NonDigitUpperCaseCharacter = 4,
		/// <summary>
		/// Contains DigitCharacter | NonDigitLowerCaseCharacter | NonDigitUpperCaseCharacter
		/// </summary>
		All = DigitCharacter | NonDigitLowerCaseCharacter | NonDigitUpperCaseCharacter
	}
}
