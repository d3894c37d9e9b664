namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies an element that works as an interval, or a bounded domain
	/// </summary>
	public interface IInterval {
		/// <summary>
		/// Gets the element's minimum value in the interval
		/// </summary>
		double MinValue {get;}

		/// <summary>
		/// Gets the element's maximum value in the interval
		/// </summary>
		double MaxValue {get;}

		/// <summary>
		/// Queries if the interval is closed on its minimum value
		/// </summary>
		bool IsMinValueClose {get;}

		/// <summary>
		/// Queries if the interval is closed on its maximum value
		/// </summary>
		bool IsMaxValueClose {get;}
	}
}
