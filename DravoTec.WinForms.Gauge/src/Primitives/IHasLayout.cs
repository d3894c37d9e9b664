using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Defines an element which embeds layout attributes
	/// </summary>
	public interface IHasLayout: IElement {
		/// <summary>
		/// Gets the layout attributes given an element.
		/// </summary>
		LayoutAttributes Layout {get;}
	}
}
