namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies a gauge basic element that can be used in a gauge but doesn't work in the tree
	/// </summary>
	/// <remarks>This interface is mainly used to identify elements such as tickmarks that can
	/// be used as a part of a scale, instead of a tree element</remarks>
	public interface IBaseGaugeElement : IViewable {
        /// <summary>Returns the parent gauge, if this element is linked to a gauge. Returns null otherwise.</summary>
		BaseGauge ParentGauge { get; set; }
	}
}
