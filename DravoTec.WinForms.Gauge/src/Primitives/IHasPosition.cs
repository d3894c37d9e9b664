namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies an element containing a position property
	/// </summary>
	public interface IHasPosition {
		/// <summary>
		/// Gets or sets the element's position (whether inside, outside or custom)
		/// </summary>
		Position Position {
			// Selects inside, outside or custom placement.
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the custom-position value.
		/// </summary>
		float PositionCustom {
			// Used as the position value when Position selects custom placement.
			get;
			set;
		}
	}
}
