using System.Drawing;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies a gauge element that can be colored (including the Color itself)
	/// </summary>
	/// <remarks>The purpose of an IColorable element is to make a certain element easier to edit in a tree editor, since
	/// such an element provides the basic color properties, that can be directly loaded and saved in contrary of other color
	/// containers that need more operations to read and save properties from the gauge
	/// </remarks>
	public interface IColorable : IViewable {
		/// <summary>If IColorable-compliant object correspond to an element that supports transparency or linear gradient using alpha-blending, AppliedColor
		/// is the color which will be used to perform the color writes, representing a time varying color (current frame), whereas Color 
		/// represents a static, unvarying reference color that will be saved and loaded from persistent storage</summary>
		Color AppliedColor {
			// Colour for the current frame, which may vary over time through transparency or
			// gradient. Never persist it; save Color instead.
			get;
		}

		/// <summary>Gets the static color of the given element</summary>
		Color Color {
			// Static reference colour. This is the value that is saved and loaded, so it must not
			// carry per-frame changes.
			get;
			set;
		}

		/// <summary>Gets the alpha transparency value from 0 (transparent) to 255 (opaque)</summary>
		byte AlphaTransparency {
			// Ranges from 0 for fully transparent to 255 for opaque.
			get;
		}
	}
}
