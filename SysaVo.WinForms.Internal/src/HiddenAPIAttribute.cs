using System;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// Indicates that class or method is internal system-level method that should not be used in applications.
	/// </summary>
	[AttributeUsage(AttributeTargets.All)]
	public sealed class HiddenAPIAttribute : System.Attribute {
		/// <summary>
		/// Initializes a new instance of the HiddenAPIAttribute class.
		/// </summary>
		public HiddenAPIAttribute() {}

		/// <summary>
		/// Initializes a new instance of the HiddenAPIAttribute class and initialized it with the specified string.
		/// </summary>
		/// <param name="remarks">Remarks string.</param>
		public HiddenAPIAttribute(string remarks) {
			// Remarks has a private setter, so the text is fixed once the attribute is built; the
			// parameterless constructor leaves it null.
			Remarks = remarks;
		}

		/// <summary>
		/// Gets the description stored in this attribute.
		/// </summary>
		public string Remarks {
			get {
				return _remarks;
			}
			private set {
				_remarks = value;
			}
		}

		string _remarks;
	}
}
