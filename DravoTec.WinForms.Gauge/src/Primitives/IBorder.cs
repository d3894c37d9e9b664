using System.Drawing;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies a gauge element that behaves like a border, i.e. that provides colors and visibility information.
	/// </summary>
	/// <remarks>The purpose of interfaces that are IBorder-derived is to facilitate the color
	/// editing process, by working as a bridge between the graphical elements which
	/// are already present in the object model, and the required interface needed to edit a color in a TreeElementEditor.</remarks>
	public interface IBorder: IColorable, IViewable {
		/// <summary>Inside color</summary>
		Color InsideColor {
			// Main fill colour of the border. Editors read and write it through this interface
			// rather than through the concrete border type.
			get;
			set;
		}

		/// <summary>Alternate inside color for a given border</summary>
		Color AlternateInsideColor {
			// Second fill colour for the border's inside, edited alongside InsideColor.
			get;
			set;
		}
	}
}
