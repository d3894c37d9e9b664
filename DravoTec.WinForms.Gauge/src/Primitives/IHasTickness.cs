namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies a gauge element that may be thicknessed
	/// </summary>
	public interface IHasTickness {
		/// <summary>Gets or sets the thickness of this item</summary>
		float Thickness {
			// Thickness applied to this element.
			get;
			set;
		}
	}
}
