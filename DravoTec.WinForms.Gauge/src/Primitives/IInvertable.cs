namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies an element which may be inverted (mirrored horizontally or vertically)
	/// </summary>
	public interface IInvertable {
		/// <summary>Notifies whether or not the element is inverted or mirrored</summary>
		/// <remarks>In the gauge, some elements may appear in a different fashion (for instance
		/// an image inverted horizontally which appears to be always on the right, or a gauge inverted vertically)
		/// </remarks>
		bool Inverted {
			// When true, the element is drawn mirrored horizontally or vertically.
			get;
			set;
		}
	}
}
