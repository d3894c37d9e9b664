using System;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies a gauge element that has a min and a max value, both for range markers and axis section
	/// </summary>
	/// <remarks>The IRange element is used when creating range markers and section, but it can
	/// also be used standalone, since several tree editors may need such an interface to
	/// generate valid ranges or to simply browse range properties</remarks>
	[EldevexDocumentation(true)]
	public interface IRange: IInterval, IElement, IViewable {
		/// <summary>Gets or sets the minimum value of the range marker or gauge scale</summary>
        double Min { get; set;}

		/// <summary>Gets or sets the maximum value of the range marker or gauge scale</summary>
        double Max { get; set; }

		/// <summary>Event raised when the minimum value of the range marker changes</summary>
        event EventHandler MinChanged;

		/// <summary>Event raised when the maximum value of the range marker changes</summary>
        event EventHandler MaxChanged;

		/// <summary>
		/// Gets the parent scale (see Scale clas)
		/// </summary>
		Scale RelatedScale { get; }

		/// <summary>Gets the supported coloration target if the IRange-compliant object acts as a RangeMarker-like object.</summary>
		IColorable Support { get; }
	}
}
