/*
 * Helpers for painting command combo controls. One pair wraps WinForms draw and measure event data
 * into the command argument types. One paints a flat combo frame with a drop-down button and
 * returns the remaining list area. One picks a grid of rows and columns for a given item count.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;

namespace SysaVo.WinForms.Internal {
	internal static class ComboPainter {
		#region Create

		internal static DrawItemCmdEventArgs CreateDrawItemArgs(DrawItemEventArgs e, Font font, int nParam) {
			// The WinForms item state is cast straight to DrawItemCmdState, so both enums are
			// expected to share flag values.
			return new DrawItemCmdEventArgs(e.Graphics, font, e.Bounds, e.Index, (DrawItemCmdState) e.State, nParam, 0);
		}

		internal static MeasureItemCmdEventArgs CreateMeasureItemArgs(MeasureItemEventArgs e, Font font, int nIndex, int nParam) {
			return new MeasureItemCmdEventArgs(e.Graphics, font, nIndex, nParam);
		}

		#endregion

		internal static Rectangle DrawComboFrame(Graphics g, Rectangle r, bool enabled) {
			int cx = SystemInformation.HorizontalScrollBarArrowWidth;

			// draw border
			ControlPaint.DrawBorder3D(g, r, Border3DStyle.Flat);
			r.Inflate(-1, -1);

			// The list area keeps the whole frame except a scroll-arrow-wide strip on the right,
			// which becomes the button rectangle.
			Rectangle rListSel = r;
			rListSel.Width -= cx;

			r.X = rListSel.Right;
			r.Width = cx;

			if (ComboBoxRenderer.IsSupported) {
				ComboBoxRenderer.DrawDropDownButton(g, r, enabled ? ComboBoxState.Normal : ComboBoxState.Disabled);
			} else {
				ControlPaint.DrawComboButton(g, r.Left, r.Top, 16, r.Height, enabled ? ButtonState.Normal : ButtonState.Inactive);
			}

			return rListSel;
		}

		#region Factors closest to a square

		/// <summary>
		/// Rows start at the floor and columns at the ceiling of the square root, then columns grow
		/// until the grid holds count. For 7, a 2 by 3 grid gives 6, so columns become 4 for 8
		/// cells. A count of 0 gives 0 by 0.
		/// </summary>
		public static void GetNearSquareFactors(int count, out int rows, out int cols) {
			double root = Math.Sqrt(count);

			rows = (int) Math.Floor(root);
			cols = (int) Math.Ceiling(root);

			for (; ; ) {
				if (rows * cols >= count) {
					break;
				}

				cols++;
			}
		}

		#endregion
	}
}
