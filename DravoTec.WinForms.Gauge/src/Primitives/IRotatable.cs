namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies an element which may be rotated
	/// </summary>
	public interface IRotatable {
		/// <summary>Returns the angle of rotation</summary>
		float Angle {
			// Angle of rotation applied to the element.
			get;
			set;
		}
	}
}
