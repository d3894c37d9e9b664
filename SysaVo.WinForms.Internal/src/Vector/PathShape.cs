/*
 * Paints a free-form path that is parsed from D or Data text or set directly as a GraphicsPath,
 * which the shape then disposes. An Open value marks the path as open, and painting then tags the
 * graphics with an OpenPolygon extra class. Bounds come from the path when one is present.
 */
using System;

namespace SysaVo.WinForms.Internal.Vector {
	// Free form shape

	internal sealed class PathShape: Shape {
		System.Drawing.Drawing2D.GraphicsPath m_path; // path data
		System.Drawing.RectangleF m_bounds; // bounding rectangle

		public PathShape():base(Flags.NeedsTransform) {
		}

		public override bool ParseValue(string name, string value) {
			switch (name) {
				case "D":
				case "Data":
					m_path = VectorUtils.ParsePath(value);
					break;
				case "O":
				case "Open":
					// bool.Parse throws on text other than true or false, and false leaves an
					// earlier Open flag set.
					if (bool.Parse(value))
						m_flags |= Flags.Open;
					break;
				default:
					return base.ParseValue(name, value);
			}
			return true;
		}

		public override bool SetValue(string name, object value) {
			switch (name) {
				case "D":
				case "Data":
					m_path = (System.Drawing.Drawing2D.GraphicsPath)value;
					break;
				default:
					return base.SetValue(name, value);
			}
			return true;
		}

		public override void Paint(IGraphicsEx graphics,ref System.Drawing.RectangleF rect,System.Drawing.Brush brush,System.Drawing.Pen pen,ShapePaintInfo info ) {
			// The caller's extra class is replaced only when it is empty, and it is restored after
			// painting so the tag does not carry over to later shapes.
			string ExtraClass = graphics.ExtraClass;
			if (string.IsNullOrEmpty(ExtraClass)) {
				if ((m_flags & Flags.Open) != 0) {
					graphics.ExtraClass = "OpenPolygon";
				}
			}
			graphics.PaintPath(brush,pen,m_path);
			graphics.ExtraClass = ExtraClass;
		}

		public override void Dispose(bool disposing) {
			base.Dispose(disposing);
			if (disposing) {
				if (m_path != null)
					m_path.Dispose();
			}
		}

		/// <summary>
		/// With no path the base bounds are used; an empty m_bounds falls back to the path's own
		/// bounds.
		/// </summary>
		public override System.Drawing.RectangleF Bounds(ref System.Drawing.RectangleF rect) {
			if (m_path == null)
				return base.Bounds(ref rect);
			else if (m_bounds.IsEmpty)
				return m_path.GetBounds();
			return m_bounds;
		}

	}
}
