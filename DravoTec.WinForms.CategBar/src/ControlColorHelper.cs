/*
 * Wraps ControlPaint's lighter and darker shades and copies ambient colors into ColorButton
 * objects, touching only the colors whose guard bit in a flags value is clear. GetAmbientColors
 * supplies three base colors, from the display when one is given or from system colors otherwise;
 * ApplyAmbient and CopyColors use the same bit-to-color mapping.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DravoTec.WinForms.CategBar
{
	using DravoTec.WinForms.CategBar.Internal;
	using SysaVo.WinForms.Internal;

	internal class ControlColorHelper
	{
		internal static Color LightColor(Color from)
		{
			return ControlPaint.Light(from);
		}

		internal static Color DarkColor(Color from)
		{
			return ControlPaint.Dark(from);
		}

		internal static Color DarkDarkColor(Color from)
		{
			return ControlPaint.DarkDark(from);
		}

		internal static Color LightLightColor(Color from)
		{
			return ControlPaint.LightLight(from);
		}
		
		internal static void GetAmbientColors(IAmbientDisplay display, out Color face, out Color text, out Color border)
		{
			if (display != null)
			{
				// The second output is the display's Dark element and the third its Text element,
				// in the same order as the fallback below.
				face = display.GetElementColor(ElementColor.Face);
				text = display.GetElementColor(ElementColor.Dark);
				border = display.GetElementColor(ElementColor.Text); 
			}
			else
			{
				face = SystemColors.Control;
				text = DarkColor(face);
				border = SystemColors.ControlText;
			}
		}

		internal static void ApplyAmbient(IAmbientDisplay display, ColorButton cb, ColorButton styled)
		{
			Color base1, base2, fore, light;

			// get new colors
			GetAmbientColors(display, out base1, out base2, out fore);
			// Light is derived from the face color, not read from the display.
			light = LightColor(base1);

			// update CATEGBAR flags only
			if ((styled.Flags & ObjectFlags.Visible) == 0)
			{
				cb.Face = base1;
			}
			if ((styled.Flags & ObjectFlags.Hovered) == 0)
			{
				cb.Text = fore;
			}
			if ((styled.Flags & ObjectFlags.Pressed) == 0)
			{
				cb.ActiveText = fore;
			}
			if ((styled.Flags & ObjectFlags.Enabled) == 0)
			{
				cb.Dark = base2;
			}
			if ((styled.Flags & ObjectFlags.Tagged) == 0)
			{
				cb.ActiveFace = base1;
			}
			if ((styled.Flags & ObjectFlags.Checked) == 0)
			{
				cb.Light = light;
			}

			// Flags are copied from styled after the colors, so cb's guard bits end up equal to
			// styled's.
			cb.Flags = styled.Flags;
		}

		// backup => new
		internal static void CopyColors(ColorButton backup, ColorButton styled)
		{
			// Guard bits are read from backup itself: each color of styled is copied into backup
			// only where backup's bit is clear, and the flags stay as they were.
			ObjectFlags flags = backup.Flags;

			if ((flags & ObjectFlags.Visible) == 0)
			{
				backup.Face = styled.Face;
			}
			if ((flags & ObjectFlags.Hovered) == 0)
			{
				backup.Text = styled.Text;
			}
			if ((flags & ObjectFlags.Pressed) == 0)
			{
				backup.ActiveText = styled.ActiveText;
			}
			if ((flags & ObjectFlags.Tagged) == 0)
			{
				backup.ActiveFace = styled.ActiveFace;
			}
			if ((flags & ObjectFlags.Enabled) == 0)
			{
				backup.Dark = styled.Dark;
			}
			if ((flags & ObjectFlags.Checked) == 0)
			{
				backup.Light = styled.Light;
			}

			backup.Flags = flags;
		}

	}
}
