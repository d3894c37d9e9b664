using System.Drawing;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// The elements whose colours a host (the ambient of a bar) hands to the controls it holds.
	/// </summary>
	public enum ElementColor {
		/// <summary>Background of the host's elements.</summary>
		Face,
		/// <summary>Text drawn on the face.</summary>
		Text,
		/// <summary>Shadow edge of the face.</summary>
		Dark,
		/// <summary>The darkest shadow, used for fills and check marks.</summary>
		FillDarkShadow,
		/// <summary>The element under the pointer.</summary>
		HotTrack
	}

	/// <summary>
	/// A host that gives the colours of its elements, so the controls it holds follow its scheme.
	/// </summary>
	public interface IAmbientDisplay {
		Color GetElementColor(ElementColor element);
	}
}
