using System.Drawing;
using SysaVo.WinForms.Internal.UI;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// Colors of command menus and menu-like buttons, taken from the system colors and the control
	/// style highlight.
	/// </summary>
	public static class MenuColors {
		/// <summary>Background of an entry under the pointer.</summary>
		public static Color MenuBackHighlighted {
			get { return ControlStyleUtils.HighlightBackgroundColor; }
		}

		/// <summary>Border of an entry under the pointer.</summary>
		public static Color MenuBorderHighlighted {
			get { return ControlStyleUtils.BorderHighlightColor; }
		}

		/// <summary>Background of the entry list.</summary>
		public static Color MenuBackNotSelected {
			get { return SystemColors.Window; }
		}

		/// <summary>Background of the selected entry, joined to its option panel.</summary>
		public static Color MenuBackSelected {
			get { return SystemColors.Control; }
		}

		/// <summary>Border of the menu, of the selected entry and of the title.</summary>
		public static Color MenuBorderSelected {
			get { return SystemColors.ControlDark; }
		}

		public static Color MenuBorderSeparatorLight {
			get { return SystemColors.ControlLight; }
		}

		public static Color MenuBorderSeparatorDark {
			get { return SystemColors.ControlDark; }
		}

		/// <summary>Left end of the side band gradient.</summary>
		public static Color MenuGradientStart {
			get { return SystemColors.ControlLightLight; }
		}

		/// <summary>Right end of the side band gradient.</summary>
		public static Color MenuGradientEnd {
			get { return SystemColors.Control; }
		}
	}
}
