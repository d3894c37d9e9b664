using System;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies a gauge style
	/// </summary>
	[
	 EldevexDocumentation(true)
	] 
	public interface IStyle: IComparable {
		/// <summary>Returns the name of the current style</summary>
		string Name {
			// Display name of the style.
			get;
		}

		/// <summary>Indicates whether this style is built-in.</summary>
		bool BuiltIn {
			// Distinguishes built-in styles from user-defined ones.
			get;
		}

		/// <summary>Returns the native value corresponding to the style and type.</summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		Enum NativeStyleValue {
			// Enum value behind this style. Hidden from editor browsing.
			get;
		}
	}
}
