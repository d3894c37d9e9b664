/*
 * Paints a category bar as a column of tabs with cut top corners, an optional 32-pixel icon and a
 * caption, and swaps the bar's own settings in and out around that look. The constructor saves the
 * bar's gaps, caption font and a clone of its colors, then installs ambient colors, a bold caption
 * font, new gaps and hot tracking; RestoreCategoryBar puts the saved values back. The colors set
 * by ApplyAmbientColors (active, border) and the hot-track fill built on first use (activetext)
 * are shared by PaintItem, PaintSeparator and SeparatorColor.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace DravoTec.WinForms.CategBar
{
	using DravoTec.WinForms.CategBar.Internal;
	using SysaVo.WinForms.Internal;

	internal sealed class CategoryBarPainter : ICategoryBarPainter, IAmbientNotification
	{

		internal const FontStyle TitleFontStyle = FontStyle.Bold;
		internal const int SeparatorWidth = 1;
		internal const int BorderGap = 8;

		private CategoryBar cb;
		private Color active;
		private Color activetext;
		private Color border;
		private bool bold;
		private Font boldCaptionFont;
		private Color highlight;
		/// <summary>
		/// Clone of the bar's colors taken before any change; its Flags decide which colors
		/// ApplyAmbientColors may overwrite, and its colors are what RestoreCategoryBar copies
		/// back.
		/// </summary>
		private ColorButton c3dStyle;
		private Rectangle gaps;
		private Font origFont;

		public CategoryBarPainter(CategoryBar cb)
		{
			this.cb = cb;

			gaps = cb.BorderGaps;
			origFont = cb.CaptionFont;

			// Cloned before ApplyAmbientColors runs, so the clone keeps the caller's colors and
			// flags rather than the ambient ones.
			c3dStyle = cb.Colors.Clone();
			ApplyAmbientColors(null);

			// Gaps of 8 on the left, right and bottom, and SeparatorWidth (1) on top.
			cb.BorderGaps = new Rectangle(BorderGap, SeparatorWidth, BorderGap, BorderGap);
			cb.CaptionFont = boldCaptionFont = new Font(cb.ItemFont, FontStyle.Bold);

			cb.Flags |= CategoryBar.BarFlags.HotTracking;
			cb.Flags &= ~CategoryBar.BarFlags.Scroll;
		}
		
		#region ICategoryBarPainter Members

		Rectangle ICategoryBarPainter.PaintExternal(SysaVo.WinForms.Internal.IGraphicsEx gfx, Rectangle bounds, Size offset, ColorButton colors)
		{
			return bounds;
		}
	
		void ICategoryBarPainter.PaintItem(IGraphicsEx gfx, Rectangle rcAll, Rectangle rcItem, Category category, ColorButton colors, PainterItemStates states, Size offset)
		{
			Brush brush;
			Color a, b;
			bool outlined;
			Pen pen;
			int indentLeft;
			// Keeps the unshifted bounds, so the icon is drawn from the item's top while the tab
			// shape starts 8 pixels lower.
			Rectangle rcPicture = rcAll;
			
			rcAll.Y += 8;
			rcAll.Height -= 8;

			if ((states & PainterItemStates.HotTrack) != 0)
			{
				// activetext starts as Color.Empty, so the hot-track fill is computed on the first
				// hot-tracked paint and reused after that.
				if (activetext.IsEmpty)
				{
					UpdateColors();
				}
				a = activetext;
				b = border;
				outlined = true;
			}
			else if ((states & PainterItemStates.Current) != 0)
			{
				a = b = colors.ActiveFace;
				outlined = true;
			}
			else
			{
				a = colors.Face;
				b = active;
				// ApplyAmbientColors sets bold to true, so plain items get a solid Face fill with
				// an outline in the active color.
				outlined = bold;
			}

			// border
			Point [] points = new Point[]
							  {
									  new Point(rcAll.X, rcAll.Y + 2),
									  new Point(rcAll.X, rcAll.Bottom),
									  new Point(rcAll.Right, rcAll.Bottom),
									  new Point(rcAll.Right, rcAll.Y + 2),
									  new Point(rcAll.Right - 2, rcAll.Y),
									  new Point(rcAll.Left + 2, rcAll.Y)
							  };

			// fill inside
			if (outlined || a == b)
			{
				// A solid brush whenever the shape is outlined or both colors match; the
				// horizontal gradient from a to b is used only otherwise.
				brush = new SolidBrush(a);
			}
			else
			{
				brush = new LinearGradientBrush(rcAll, a, b, LinearGradientMode.Horizontal);
			}

			// The six points trace the tab: straight sides and bottom, with both top corners cut 2
			// pixels diagonally.
			gfx.FillPolygon(brush, points);
			brush.Dispose();

			if (outlined)
			{
				pen = new Pen(b);
				gfx.DrawPolygon(pen, points);
				pen.Dispose();
			}

			// picture
			if (cb.ImageBig != null && category.Picture != -1 &&
				((states & PainterItemStates.Current) == 0 || (category.Client.Flags & CategoryFlags.PaintIcon) == 0))
			{
				// Icons sit side by side in one strip, 32 pixels each, so Picture 3 is cut from x
				// = 96; the current item leaves its icon out when its client sets PaintIcon.
				gfx.Graphics.DrawImage(
					cb.ImageBig, 
					new Rectangle(rcPicture.X + 3, rcPicture.Y, 32, 32),
					category.Picture * 32,
					0,
					32,
					32,
					GraphicsUnit.Pixel
					);
				// 3 pixels of margin plus 32 of icon plus 1 of space; CalcMinSize adds the same 36
				// to the measured text.
				indentLeft = 36;
			}
			else
			{
				indentLeft = 8;
			}

			// text
			rcAll.X += indentLeft;
			rcAll.Width -= indentLeft;

			cb.DrawCaption(
				gfx, 
				rcAll,
				category,
				colors,
				false, 
				(states & PainterItemStates.Current) != 0);

			if ((states & PainterItemStates.Active) != 0)
			{
				pen = new Pen(border);
				// Grown by one pixel and drawn on the left, bottom and right only, so the top
				// stays open.
				rcItem.Inflate(1, 1);
				gfx.DrawLine(pen, rcItem.X, rcItem.Y, rcItem.X, rcItem.Bottom);
				gfx.DrawLine(pen, rcItem.X, rcItem.Bottom, rcItem.Right, rcItem.Bottom);
				gfx.DrawLine(pen, rcItem.Right, rcItem.Y, rcItem.Right, rcItem.Bottom);
				pen.Dispose();
			}
		}

		int ICategoryBarPainter.PaintSeparator(SysaVo.WinForms.Internal.IGraphicsEx gfx, ColorButton colors, Rectangle rcParent, int y, bool dotted)
		{
			Pen pen;

			pen = new Pen(this.border);
			gfx.DrawLine(pen, rcParent.X, y, rcParent.Right, y);
			pen.Dispose();

			// Returned so the caller advances past the 1-pixel line just drawn.
			return SeparatorWidth;
		}

		void ICategoryBarPainter.Recalculate(int maskYOffset, ref PainterSizes sizes)
		{
			// Item height is fixed at 34 pixels whatever the caption font.
			sizes.ItemHeight = 34;
			sizes.ExtraSpace = 2;
		}

		Rectangle ICategoryBarPainter.AdjustRect(PainterRect type, Rectangle rc)
		{
			switch (type)
			{
			case PainterRect.Child:
				// The child area shrinks by one pixel on each side and the scroll area grows by
				// one; any other type comes back unchanged.
				rc.Inflate(-1, -1);
				break;

			case PainterRect.Scroll:
				rc.Inflate(1, 1);
				break;
			}
			return rc;
		}
		
		Size ICategoryBarPainter.CalcMinSize(IGraphicsEx gfx, string text, Font font)
		{
			Size size = gfx.MeasureString(text, font).ToSize();
			size.Width += 36;

			return size;
		}

		PainterFlags ICategoryBarPainter.Flags
		{
			get	{	return PainterFlags.SimpleSeparator;	}
		}

		Size	ICategoryBarPainter.SeparatorSize
		{
			get	{	return new Size(1, 1);	}
		}

		Color ICategoryBarPainter.SeparatorColor(ColorButton colors)
		{
			return this.border;
		}

		#endregion
		
		#region IAmbientNotification Members

		void ICategoryBarPainter.RestoreCategoryBar()
		{
			ObjectFlags flags;
			
			if (this.boldCaptionFont != null)
			{
				this.boldCaptionFont.Dispose();
				this.boldCaptionFont = null;
			}

			cb.CaptionFont = origFont;
			flags = cb.Colors.Flags;

			if ((flags & ObjectFlags.Visible) == 0)
			{
				cb.Colors.Face = this.c3dStyle.Face;
			}
			if ((flags & ObjectFlags.Tagged) == 0)
			{
				cb.Colors.ActiveFace = this.c3dStyle.ActiveFace;
			}
			if ((flags & ObjectFlags.Hovered) == 0)
			{
				cb.Colors.Text = this.c3dStyle.Text;
			}
			if ((flags & ObjectFlags.Pressed) == 0)
			{
				cb.Colors.ActiveText = this.c3dStyle.ActiveText;
			}
			if ((flags & ObjectFlags.Focused) == 0)
			{
				cb.Colors.Inside = this.c3dStyle.Inside;
			}
			
			cb.Colors.Flags = flags;
			cb.BorderGaps = this.gaps;
		}

		void IAmbientNotification.UpdateColors(IAmbientDisplay display)
		{
			ApplyAmbientColors(display);
		}


		void ApplyAmbientColors(IAmbientDisplay display)
		{
			Color dark, base1, light;
			
			// light receives the second output (the display's Dark element, or ControlPaint.Dark
			// of SystemColors.Control when display is null) and dark the third (the Text element
			// or ControlText).
			ControlColorHelper.GetAmbientColors(display, out base1, out light, out dark);

			Color _highLight = ControlColorHelper.LightColor(base1);

			// update CATEGBAR flags only
			if ((c3dStyle.Flags & ObjectFlags.Visible) == 0)
			{
				cb.Colors.Face = _highLight;
			}
			if ((c3dStyle.Flags & ObjectFlags.Tagged) == 0)
			{			
				cb.Colors.ActiveFace = light;
			}
			if ((c3dStyle.Flags & ObjectFlags.Pressed) == 0)
			{
				cb.Colors.ActiveText = Color.White;
			}

			if ((c3dStyle.Flags & ObjectFlags.Hovered) == 0)
			{
				cb.Colors.Text = dark;
			}
			if ((c3dStyle.Flags & ObjectFlags.Focused) == 0)
			{
				cb.Colors.Inside = _highLight;
			}

			if ((c3dStyle.Flags & ObjectFlags.Enabled) == 0)
			{
				cb.Colors.Dark = light;
			}

			cb.Colors.Flags = c3dStyle.Flags;

			// The gradient end, the outline and the separator all use the same second ambient
			// output.
			active = light;
			border = light;
			highlight = Color.White;
			bold = true;
		}
		
		private void UpdateColors()
		{
			const int TransparentFactor = 64;
			// Alpha is dropped here and set to 64 in DoTransparent, so the result is Highlight
			// laid about one quarter strong over white.
			Color start = AdjustAlpha(SystemColors.Highlight);

			Bitmap bmp = new Bitmap(1, 1);
			Graphics gfx = Graphics.FromImage(bmp);

			this.activetext = DoTransparent(gfx, bmp, TransparentFactor, start);

			gfx.Dispose();
			bmp.Dispose();
		}

		private Color DoTransparent(Graphics gfx, Bitmap bmp, int alpha, Color start)
		{
			// The pixel is reset to white before the fill so the blend always starts from white;
			// with alpha 64 a channel of 0 reads back as about 255 - 255 * 64 / 255 = 191.
			bmp.SetPixel(0, 0, Color.White);
			
			SolidBrush brush = new SolidBrush(Color.FromArgb(alpha, start.R, start.G, start.B));
			gfx.FillRectangle(brush, 0, 0, 1, 1);
			brush.Dispose();

			return bmp.GetPixel(0, 0);
		}

		private Color AdjustAlpha(Color from)
		{
			// remove alpha
			int R = (int) from.R;
			int G = (int) from.G;
			int B = (int) from.B;

			// FromArgb with three values yields a fully opaque color with the same channels.
			return Color.FromArgb(R, G, B);
		}
		
		#endregion

		#region IDisposable Members

		void IDisposable.Dispose()
		{
		}

		#endregion

	};
}
