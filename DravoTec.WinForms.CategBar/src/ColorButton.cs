/*
 * Holds the colors used to paint a button-like face and its edges, and records in ChangedFlags
 * which colors were set through the public properties. Each setter marks its own ObjectFlags bit.
 * SetColorVariations derives the dark and light shades from one base color through CalcDarkShades
 * and CalcLightShades. PaintFace draws bevel bands with DrawEdges, shrinking the rectangle one
 * pixel per band, then may fill the interior. Serialize reads or writes all nine colors and the
 * flags through one IPersistBase.
 */
using DravoTec.WinForms;
using DravoTec.WinForms.CategBar;
using SysaVo.WinForms.Internal;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DravoTec.WinForms.CategBar
{
	/// <summary>
	/// Implements collection of colors used to paint buttons.
	/// </summary>

	public sealed class ColorButton : IPersistable
	{
		#region Members

		/// <summary>
		/// Raw color values that painters read directly; assigning these fields skips the
		/// ChangedFlags marking that the properties do.
		/// </summary>
		internal Color			FaceColor, ActiveFaceColor, DarkColor, DarkerColor;
		internal Color			LightColor, LighterColor;
		internal Color			TextColor, ActiveTextColor;
		internal Color			InsideColor;
		/// <summary>
		/// Bit set of the colors assigned through the properties. The ObjectFlags names serve only
		/// as markers, e.g. Visible for Face and Tagged for ActiveFace.
		/// </summary>
		internal ObjectFlags	ChangedFlags;

		#endregion
		#region Constructions

		/// <summary>
		/// Starts from the system control colors, with ActiveFace equal to Face, ActiveText equal
		/// to Text, no Inside color and no changed bits.
		/// </summary>
		public ColorButton ()
		{
			FaceColor = Color.FromKnownColor (KnownColor.Control);
			ActiveFaceColor = FaceColor;
			DarkColor = Color.FromKnownColor (KnownColor.ControlDark);
			DarkerColor = Color.FromKnownColor (KnownColor.ControlDarkDark);
			LightColor = Color.FromKnownColor (KnownColor.ControlLight);
			LighterColor = Color.FromKnownColor (KnownColor.ControlLightLight);
			ActiveTextColor = TextColor = Color.FromKnownColor (KnownColor.ControlText);
			InsideColor = Color.Empty;
		}

		#endregion
		#region Methods

		/// <summary>
		/// The same ref calls serve both loading and saving, so the key names must stay stable for
		/// stored data to load back. Flags is passed default(ObjectFlags) as its default value.
		/// </summary>
		void IPersistable.Serialize (bool reader, IPersistBase s)
		{
			s.Serialize ("Face", ref FaceColor);
			s.Serialize ("ActiveFace", ref ActiveFaceColor);
			s.Serialize ("Dark", ref DarkColor);
			s.Serialize ("Darker", ref DarkerColor);
			s.Serialize ("Light", ref LightColor);
			s.Serialize ("Lighter", ref LighterColor);
			s.Serialize ("Text", ref TextColor);
			s.Serialize ("ActiveText", ref ActiveTextColor);
			s.Serialize ("Inside", ref InsideColor);
			ChangedFlags = (ObjectFlags) s.Serialize ("Flags", ChangedFlags, default (ObjectFlags));
		}

		public Color		Face
		{
			get {
				return FaceColor;
			}
			set {
				FaceColor = value;
				ChangedFlags |= ObjectFlags.Visible;
			}
		}
		public Color		ActiveFace
		{
			get {
				return ActiveFaceColor;
			}
			set {
				ActiveFaceColor = value;
				ChangedFlags |= ObjectFlags.Tagged;
			}
		}
		public Color		Dark
		{
			get {
				return DarkColor;
			}
			set {
				DarkColor = value;
				ChangedFlags |= ObjectFlags.Enabled;
			}
		}
		public Color		Light
		{
			get {
				return LightColor;
			}
			set {
				LightColor = value;
				ChangedFlags |= ObjectFlags.Checked;
			}
		}
		public Color		Text
		{
			get {
				return TextColor;
			}
			set {
				TextColor = value;
				ChangedFlags |= ObjectFlags.Hovered;
			}
		}
		public Color		ActiveText
		{
			get {
				return ActiveTextColor;
			}
			set {
				ActiveTextColor = value;
				ChangedFlags |= ObjectFlags.Pressed;
			}
		}
		public Color		Inside
		{
			get {
				return InsideColor;
			}
			set {
				InsideColor = value;
				ChangedFlags |= ObjectFlags.Focused;
			}
		}
		/// <summary>
		/// Marks Face as set and clears the bits for Dark and Light, plus Selected and Expanded,
		/// because those shades are now derived. ActiveFace and the text colors keep their values.
		/// </summary>
		public void		SetColorVariations(Color clr)
		{
			FaceColor = clr;
			ChangedFlags |= ObjectFlags.Visible;
			ChangedFlags &= ~(ObjectFlags.Enabled | ObjectFlags.Selected | ObjectFlags.Checked | ObjectFlags.Expanded);
			ColorButton.CalcDarkShades(clr, out DarkColor, out DarkerColor);
			ColorButton.CalcLightShades(clr, out LightColor, out LighterColor);
		}
		/// <summary>
		/// Adding 1 first lets 255 scale evenly: 256 gives 224 and 192. Example: (200, 100, 0)
		/// gives dark (175, 88, 0) and darker (150, 75, 0). Alpha is kept.
		/// </summary>
		internal static void	CalcDarkShades(Color color, out Color dark, out Color darker)
		{
			int r = color.R + 1;
			int g = color.G + 1;
			int fullDepth = color.B + 1;
			dark = Color.FromArgb ((int) color.A, 7 * r / 8, 7 * g / 8, 7 * fullDepth / 8);
			darker = Color.FromArgb ((int) color.A, 6 * r / 8, 6 * g / 8, 6 * fullDepth / 8);
		}
		/// <summary>
		/// Channels are scaled by 9/8 and 10/8 and capped at 255. Example: (200, 100, 0) gives
		/// light (225, 112, 0) and lighter (250, 125, 0). Black stays black.
		/// </summary>
		internal static void	CalcLightShades(Color color, out Color light, out Color lighter)
		{
			int r = color.R;
			int g = color.G;
			int fullDepth = color.B;
			light = Color.FromArgb ((int) color.A, Math.Min (255, 9 * r / 8), Math.Min (255, 9 * g / 8), Math.Min (255, 9 * fullDepth / 8));
			lighter = Color.FromArgb ((int) color.A, Math.Min (255, 10 * r / 8), Math.Min (255, 10 * g / 8), Math.Min (255, 10 * fullDepth / 8));
		}
		internal void		PaintFace(IGraphicsEx graphics, ref Rectangle rc, CategoryOptions options, ItemStates states)
		{
			Rectangle rect = rc;
			Color light;
			Color dark;
			while (true) {
				// Outer band: Raised draws top-left in Light and bottom-right in Darker, and
				// otherwise Dark over Light. The rectangle shrinks one pixel even when Content is
				// clear and no edge is drawn.
				if ((options & CategoryOptions.SelectableExpandable) != 0) {
					if ((options & CategoryOptions.Raised) != 0) {
						light = LightColor;
						dark = DarkerColor;
					} else {
						light = DarkColor;
						dark = LightColor;
					}
					if ((states & ItemStates.Content) != 0) {
						DrawEdges (graphics, ref rect, light, dark, states);
					}
					rect.Inflate (-1, -1);
				}
				// Inner band: flat styles pair Face or Light with Dark, and the others pair Black
				// or Dark with Face.
				if ((options & CategoryOptions.BorderedHidden) != 0) {
					if ((options & CategoryOptions.Flat) != 0) {
						if ((options & CategoryOptions.Raised) != 0) {
							light = FaceColor;
						} else {
							light = LightColor;
						}
						dark = DarkColor;
					} else {
						if ((options & CategoryOptions.Sunken) != 0) {
							light = Color.Black;
						} else {
							light = DarkColor;
						}
						dark = FaceColor;
					}
					if ((states & ItemStates.Content) != 0) {
						DrawEdges (graphics, ref rect, light, dark, states);
					}
					rect.Inflate (-1, -1);
				}
				// Only the exact combination Raised|Sunken|Flat|Etched loops again. Clearing
				// Raised and Flat makes this test fail on the next pass, so there are at most two
				// passes, the second drawing inside the first.
				if (options != (CategoryOptions.Raised | CategoryOptions.Sunken | CategoryOptions.Flat | CategoryOptions.Etched)) {
					break;
				}
				options &= ~(CategoryOptions.Raised | CategoryOptions.Flat);
			}
			// Fills what remains inside the bands, using ActiveFace for a Locked item.
			if ((states & ItemStates.Shadow) != 0) {
				Color face;
				if ((states & ItemStates.Locked) != 0) {
					face = ActiveFaceColor;
				} else {
					face = FaceColor;
				}
				using (Brush brush = new SolidBrush (face)) {
					graphics.FillRectangle (brush, rect);
				}
			}
			// Only a Pressed item hands the shrunken interior back to the caller through rc.
			if ((states & ItemStates.Pressed) != 0) {
				rc = rect;
			}
		}

		/// <summary>
		/// The light pen draws the top edge (TopBorder) and the left edge (OuterBorder). The dark
		/// pen draws the right edge (LeftBorder) and the bottom edge (RightBorder). The far edges
		/// use Right - 1 and Bottom - 1 so every line stays inside rc.
		/// </summary>
		internal void		DrawEdges(IGraphicsEx graphics, ref Rectangle rc, System.Drawing.Color light, System.Drawing.Color dark, ItemStates states)
		{
			using (Pen pen = new Pen (light)) {
				if ((states & ItemStates.TopBorder) != 0) {
					graphics.DrawLine (pen, rc.Left, rc.Top, rc.Right - 1, rc.Top);
				}
				if ((states & ItemStates.OuterBorder) != 0) {
					graphics.DrawLine (pen, rc.Left, rc.Top, rc.Left, rc.Bottom - 1);
				}
			}
			using (Pen pen1 = new Pen (dark)) {
				if ((states & ItemStates.LeftBorder) != 0) {
					graphics.DrawLine (pen1, rc.Right - 1, rc.Top, rc.Right - 1, rc.Bottom - 1);
				}
				if ((states & ItemStates.RightBorder) != 0) {
					graphics.DrawLine (pen1, rc.Left, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1);
				}
			}
		}

		internal ObjectFlags	Flags
		{
			get {
				return ChangedFlags;
			}
			set {
				ChangedFlags = value;
			}
		}
		/// <summary>
		/// Shallow copy; every field is a Color or flag value, so later changes to either object do
		/// not affect the other.
		/// </summary>
		internal ColorButton	Clone()
		{
			return (ColorButton) MemberwiseClone ();
		}

		#endregion
	}
}
