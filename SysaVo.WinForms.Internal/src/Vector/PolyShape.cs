using System;

namespace SysaVo.WinForms.Internal.Vector {
	// Polygon or Polyline

	internal sealed class PolyShape: Shape {
		System.Drawing.PointF[] m_points; // float vertices
		/// <summary>
		/// Float points take precedence: when both arrays are set, only m_points is used.
		/// </summary>
		System.Drawing.Point[] m_intPoints; // int vertices required for Polyline

		public PolyShape(bool open):base(Flags.NeedsTransform) {
			if (open) {
				m_flags |= Flags.Open;
			}
		}

		public override bool ParseValue(string name, string value) {
			switch (name) {
				case "P":
				case "Points":
					m_points = VectorUtils.ParsePointsF(value);
					break;
				default:
					return base.ParseValue(name, value);
			}
			return true;
		}

		public override bool SetValue(string name, object value) {
			switch (name) {
				case "P":
				case "Points":
					// Any value that is not a PointF array is cast to a Point array; another type
					// throws InvalidCastException, and a null value clears m_intPoints.
					var points = value as System.Drawing.PointF[];
					if (points != null)
						m_points = points;
					else
						m_intPoints = (System.Drawing.Point[])value;
					break;
				default:
					return base.SetValue(name, value);
			}
			return true;
		}

		public override System.Drawing.RectangleF Bounds(ref System.Drawing.RectangleF rect) {
			if (m_points != null) {
				// The bounds include the stroke thickness; with no points they are empty.
				return VectorUtils.Bounds(m_points,m_strokeThickness);
			}
			else if (m_intPoints != null) {
				return VectorUtils.Bounds(m_intPoints,m_strokeThickness);
			}
			return System.Drawing.RectangleF.Empty;
		}

		public override void Paint(IGraphicsEx graphics,ref System.Drawing.RectangleF rect,System.Drawing.Brush brush,System.Drawing.Pen pen,ShapePaintInfo info ) {
			var open = ((m_flags & Flags.Open) != 0);

			// Float points are painted as a closed polygon unless the shape is open; an open
			// shape is drawn as a polyline through the rounded integer points, only with a pen.
			if (m_points != null) {
				if (open) {
					if (pen != null)
						graphics.DrawPolyLine(pen,Array.ConvertAll(m_points,System.Drawing.Point.Round));
				}
				else {
					graphics.PaintPolygon(brush,pen,m_points);
				}
			}
			else if (m_intPoints != null) {
				if (open) {
					graphics.DrawPolyLine(pen,m_intPoints);
				}
				else {
					graphics.PaintPolygon(brush,pen,m_intPoints);
				}
			}
		}
	}
}
