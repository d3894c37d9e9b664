namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies an element which can work as a range bar
	/// </summary>
	public interface IRangeBar: IColorable {
		/// <summary>Gets the border of the rangebar</summary>
		BarBorder Border {get;}
	}
}
