namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies an element that may corresponds to a shape that may be visible or invisible
	/// </summary>
	public interface IViewable {
		/// <summary>Visibility property</summary>
		bool Visible {
			get;
			set;
		}
	}
}
