using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Represents an element related to a single gauge
	/// </summary>
	public interface IElement: IGaugeServiceProviderContainer {
        /// <summary>Gets the gauge the element is part of</summary>
        BaseGauge RelatedGauge { get; }

        /// <summary>
        /// Marks the gauge and the containing control to be invalidated
        /// </summary>
        void InvalidateGauge();
	}
}
