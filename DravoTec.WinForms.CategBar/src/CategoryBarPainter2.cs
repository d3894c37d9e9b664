/*
 * Paints a category bar in a flat style and restores the bar when the painter is removed. The
 * constructor takes a snapshot of the bar's colors and border, then changes the bar's flags and
 * border. The ICategoryBarPainter members give item heights, separator sizes and rectangle
 * adjustments during layout and painting. Item faces are drawn through the bar's
 * ColorButton.PaintFace. RestoreCategoryBar writes the saved colors and border back, and ambient
 * color updates are merged using the same snapshot.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DravoTec.WinForms;
using DravoTec.WinForms.CategBar;
using DravoTec.WinForms.CategBar.Internal;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.CategBar
{
	internal sealed class CategoryBarPainter2: ICategoryBarPainter, IAmbientNotification
	{
		#region Members

		private DravoTec.WinForms.CategBar.CategoryBar categoryBar;
		/// <summary>
		/// Copy of the bar's colors taken at construction. RestoreCategoryBar and UpdateColors both
		/// read it, so it must stay separate from the live Colors object.
		/// </summary>
		private ColorButton _colorButton;
		private DockBorder _dockBorder;

		#endregion

		#region Constructions

		public CategoryBarPainter2 (DravoTec.WinForms.CategBar.CategoryBar categoryBar)
		{
			this.categoryBar = categoryBar;
			// Cloned before anything here touches the bar's colors, so the snapshot holds the
			// values the bar had on arrival.
			_colorButton = this.categoryBar.Colors.Clone();
			_dockBorder = this.categoryBar.Border;
			this.categoryBar.Flags &= ~DravoTec.WinForms.CategBar.CategoryBar.BarFlags.OwnsBigImage;
			this.categoryBar.Flags |= DravoTec.WinForms.CategBar.CategoryBar.BarFlags.Selectable;
			this.categoryBar.Border = (DockBorder) 1;
		}

		#endregion

		#region Interface

		#region ICategoryBarPainter

		Rectangle ICategoryBarPainter.PaintExternal (IGraphicsEx graphics, Rectangle rc, Size size, ColorButton colors)
		{
			rc.Width += 1;
			return rc;
		}

		/// <summary>
		/// Every item gets the outer, top, left and right border bits plus Shadow, so PaintFace
		/// fills its interior. The current item also gets Locked, which makes that fill use
		/// ActiveFaceColor, and flag passes the same fact to DrawCaption.
		/// </summary>
		void ICategoryBarPainter.PaintItem (IGraphicsEx graphics, Rectangle rc, Rectangle clientRect, Category category, ColorButton colors, PainterItemStates states, Size size)
		{
			ItemStates buttonFlags = ItemStates.OuterBorder | ItemStates.TopBorder | ItemStates.LeftBorder | ItemStates.RightBorder | ItemStates.Shadow;
			bool flag;
			if ((states & PainterItemStates.Current) != 0) {
				buttonFlags |= ItemStates.Locked;
				flag = true;
			} else {
				flag = false;
			}

			// When the previous item is active, a strip one item height above, as wide as
			// size.Width, is repainted with only the RightBorder bit, which DrawEdges draws as the
			// bottom line.
			if ((states & PainterItemStates.PrevActive) != 0) {
				Rectangle prevRect = rc;
				prevRect.Offset (0, -rc.Height);
				prevRect.Width = size.Width;
				colors.PaintFace (graphics, ref prevRect, categoryBar.ActiveFrameStyle, ItemStates.RightBorder);
			}

			colors.PaintFace (graphics, ref rc, categoryBar.ActiveFrameStyle, buttonFlags);
			categoryBar.DrawCaption (graphics, rc, category, colors, false, flag);
		}

		/// <summary>
		/// Draws a horizontal line at y across rc whatever vertical is, and returns 1 as the space
		/// used, matching SeparatorSize.
		/// </summary>
		int ICategoryBarPainter.PaintSeparator (IGraphicsEx graphics, ColorButton colors, Rectangle rc, int y, bool vertical)
		{
			using (Pen pen = new Pen (colors.DarkerColor)) {
				graphics.DrawLine (pen, rc.X, y, rc.Right, y);
			}
			return 1;
		}

		/// <summary>
		/// Example: fontHeight 13 and Spacing 3 give 13 + 6 + 2 = 21.
		/// </summary>
		void ICategoryBarPainter.Recalculate (int fontHeight, ref PainterSizes sizes)
		{
			sizes.ItemHeight = fontHeight + 2 * categoryBar.Spacing + 2;
		}

		/// <summary>
		/// Scroll rectangles move up one pixel and Bottom rectangles grow one pixel taller; other
		/// kinds come back unchanged.
		/// </summary>
		Rectangle ICategoryBarPainter.AdjustRect (PainterRect kind, Rectangle rc)
		{
			switch (kind) {
				case PainterRect.Scroll:
					rc.Y -= 1;
					break;
				case PainterRect.Bottom:
					rc.Height += 1;
					break;
			}
			return rc;
		}

		/// <summary>
		/// ToSize truncates the measured size before 4 pixels are added, so a width of 37.6 becomes
		/// 41.
		/// </summary>
		Size ICategoryBarPainter.CalcMinSize (IGraphicsEx graphics, string text, Font font)
		{
			Size result = graphics.MeasureString (text, font).ToSize ();
			result.Width += 4;
			return result;
		}

		PainterFlags ICategoryBarPainter.Flags
		{
			get {
				return (PainterFlags) 0;
			}
		}

		Size ICategoryBarPainter.SeparatorSize
		{
			get {
				return new Size (1, 1);
			}
		}

		Color ICategoryBarPainter.SeparatorColor (ColorButton colors)
		{
			return colors.DarkerColor;
		}

		/// <summary>
		/// Puts back the colors and border saved by the constructor.
		/// </summary>
		void ICategoryBarPainter.RestoreCategoryBar ()
		{
			ControlColorHelper.CopyColors (this.categoryBar.Colors, _colorButton);
			categoryBar.Border = _dockBorder;
		}

		#endregion

		#region IAmbientNotification

		void IAmbientNotification.UpdateColors (IAmbientDisplay display)
		{
			ControlColorHelper.ApplyAmbient (display, this.categoryBar.Colors, _colorButton);
		}

		/// <summary>
		/// Nothing to release; the pens used while painting are disposed where they are created.
		/// </summary>
		void IDisposable.Dispose ()
		{
		}

		#endregion

		#endregion
	}
}
