using SysaVo.WinForms;
using DravoTec.WinForms.Gauge.Designer;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies an element which should behave as a font
	/// </summary>
	public interface IHasGaugeFont {
		/// <summary>
		/// Gets the font of a given gauge element
		/// </summary>
		GaugeFont Font {get; set;}
	}
}
