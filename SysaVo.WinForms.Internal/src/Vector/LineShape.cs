/*
 * Draws one straight line whose endpoints come from the X1, Y1, X2 and Y2 values, given either as
 * text or as boxed floats. Other names go to the base shape. Both endpoints start at the origin
 * and are offsets from the paint rectangle's corner.
 */
using System;

namespace SysaVo.WinForms.Internal.Vector {
	// Simple line

	internal sealed class LineShape: Shape {
		System.Drawing.PointF m_start;
		System.Drawing.PointF m_end;

		public LineShape():base(Flags.Open) {
			m_start = m_end = System.Drawing.PointF.Empty;
		}

		public override bool ParseValue(string name, string value) {
			switch (name) {
				case "X1":
					m_start.X = VectorUtils.ParseFloat(value);
					break;
				case "X2":
					m_end.X = VectorUtils.ParseFloat(value);
					break;
				case "Y1":
					m_start.Y = VectorUtils.ParseFloat(value);
					break;
				case "Y2":
					m_end.Y = VectorUtils.ParseFloat(value);
					break;
				default:
					return base.ParseValue(name, value);
			}
			return true;
		}

		public override bool SetValue(string name, object value) {
			switch (name) {
				case "X1":
					// The value must be a boxed float; a boxed int or double fails this unboxing
					// cast.
					m_start.X = (float)value;
					break;
				case "X2":
					m_end.X = (float)value;
					break;
				case "Y1":
					m_start.Y = (float)value;
					break;
				case "Y2":
					m_end.Y = (float)value;
					break;
				default:
					return base.SetValue(name, value);
			}
			return true;
		}

		public override void Paint(IGraphicsEx graphics,ref System.Drawing.RectangleF rect,System.Drawing.Brush brush,System.Drawing.Pen pen,ShapePaintInfo info ) {
			// Only the pen is used. Example: start (0,0) and end (10,5) in a rect at (20,30) draw
			// from (20,30) to (30,35).
			graphics.DrawLine(pen,m_start.X+rect.X,m_start.Y+rect.Y,m_end.X+rect.X,m_end.Y+rect.Y);
		}
	}
}
