namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies an element that contains digital images to represent a value
	/// </summary>
	public interface IDigitalContainer {
		/// <summary>Queries if a specific character is supported by the digital container
		/// </summary>
		/// <param name="c">Character to check</param>
		/// <returns>Returns true if the given character is supported and false otherwise</returns>
		bool SupportCharacter(char c);

		/// <summary>
		/// Gets the character sets supported by an IDigitalContainer-compliant object</summary>
		CharacterSets SupportedCharacterSet {get;}
	}
}
