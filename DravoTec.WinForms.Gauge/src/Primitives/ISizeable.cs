namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies a gauge element which may change of size according to its content
	/// </summary>
	public interface ISizeable {
		/// <summary>Returns the computed size of an item</summary>
		float Size {
			// Size computed from the element's content. It can also be assigned.
			get;
			set;
		}
	}
}
