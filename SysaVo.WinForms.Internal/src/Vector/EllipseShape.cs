/*
 * Paints an ellipse inscribed in the given rectangle with the supplied brush and pen; it parses no
 * values of its own.
 */
using System;

namespace SysaVo.WinForms.Internal.Vector {
	// Ellipse

	internal sealed class EllipseShape: Shape {

		public EllipseShape():base(Flags.None) {
		}

		public override void Paint(IGraphicsEx graphics,ref System.Drawing.RectangleF rect,System.Drawing.Brush brush,System.Drawing.Pen pen,ShapePaintInfo info ) {
			graphics.PaintEllipse(brush,pen,rect.X,rect.Y,rect.Width,rect.Height);
		}
	}
}
