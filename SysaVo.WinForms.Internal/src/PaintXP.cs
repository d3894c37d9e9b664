using System;
using System.Drawing;
using System.Windows.Forms;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// Paints the images of an image strip, one cell per index, with the highlight of the command
	/// they stand for.
	/// </summary>
	public interface IUIPaint {
		/// <summary>
		/// The size of one image cell; a gap above 0 adds that much space on every side.
		/// </summary>
		Size CalcSize(int gap);

		/// <summary>
		/// Paints the highlight for hilite and states into r, then image index of the strip; an
		/// index of -1 paints the highlight only.
		/// </summary>
		void PaintImage(IGraphicsEx gx, int index, HiliteFlags hilite, CommandStates states, ref Rectangle r, ref CommandPaint cp);

		/// <summary>
		/// Sets the strip: cells of cx by cy pixels, left to right.
		/// </summary>
		void SetImage(Image image, int cx, int cy);
	}

	/// <summary>
	/// Paints strip images with the flat highlight of menus (MenuColors): a filled frame under the
	/// pointer or on the selected entry, the plain background when a highlight is turned off.
	/// </summary>
	public class PaintXP : IUIPaint {
		private Image image;
		private Size cell;

		public void SetImage(Image image, int cx, int cy) {
			this.image = image;
			cell = new Size(cx, cy);
		}

		public Size CalcSize(int gap) {
			Size size = cell;
			if (gap > 0)
				size += new Size(2 * gap, 2 * gap);
			return size;
		}

		public void PaintImage(IGraphicsEx gx, int index, HiliteFlags hilite, CommandStates states, ref Rectangle r, ref CommandPaint cp) {
			bool hot = (hilite & (HiliteFlags.Standard | HiliteFlags.On)) != 0;
			bool selected = (states & CommandStates.Selected) != 0;
			if (hot || selected) {
				// A selected entry under the pointer keeps the pointer's colour and the selection's frame.
				Color back = hot ? MenuColors.MenuBackHighlighted : MenuColors.MenuBackSelected;
				Color border = selected ? MenuColors.MenuBorderSelected : MenuColors.MenuBorderHighlighted;
				using (Brush brush = new SolidBrush(back))
				using (Pen pen = new Pen(border))
					gx.PaintRectangle(brush, pen, r.X, r.Y, r.Width - 1, r.Height - 1);
			}
			else if ((hilite & HiliteFlags.Off) != 0 && cp.brushBack != null)
				gx.PaintRectangle(cp.brushBack, null, r);
			if ((states & CommandStates.Focus) != 0)
				ControlPaint.DrawFocusRectangle(gx.Graphics, r);

			if (index < 0 || image == null || cell.Width <= 0 || cell.Height <= 0)
				return;
			Rectangle source = new Rectangle(index * cell.Width, 0, cell.Width, cell.Height);
			if (source.Right > image.Width || source.Bottom > image.Height)
				return;
			// The image is centred in the right-hand square of r, so a rectangle widened for a
			// selector keeps the image at its right.
			int x = r.Right - (r.Height + cell.Width) / 2;
			int y = r.Y + (r.Height - cell.Height) / 2;
			gx.DrawImage(image, new RectangleF(x, y, cell.Width, cell.Height), source.X, source.Y, source.Width, source.Height, GraphicsUnit.Pixel);
		}
	}
}
