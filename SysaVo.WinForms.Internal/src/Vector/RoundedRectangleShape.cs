/*
 * Paints a rectangle with elliptical corners whose radii come from RadiusX and RadiusY. Painting
 * first clamps the radii to the rectangle. If either clamped radius is zero or less, it uses plain
 * rectangle or line calls. Otherwise it builds a closed path of four arcs and four edges.
 */
using System;

namespace SysaVo.WinForms.Internal.Vector {
	// Rounded rectangle
	internal sealed class RoundedRectangleShape : Shape {
		System.Drawing.SizeF m_radius;

		public RoundedRectangleShape():base(Flags.None) {
			m_radius = System.Drawing.SizeF.Empty;
		}

		/// <summary>
		/// Each radius is capped at half the matching side so opposite corners cannot overlap.
		/// Example: radius 10x10 on a 15x40 rect gives 7.5x10.
		/// </summary>
		System.Drawing.SizeF LimitRadius(System.Drawing.RectangleF rect) {
			var s = m_radius;
			if (s.Width * 2 > rect.Width)
				s.Width = rect.Width / 2;
			if (s.Height * 2 > rect.Height)
				s.Height = rect.Height / 2;

			return s;
		}
		
		public override void Paint(IGraphicsEx graphics,ref System.Drawing.RectangleF rect,System.Drawing.Brush brush,System.Drawing.Pen pen,ShapePaintInfo info ) {
			System.Drawing.SizeF s = this.LimitRadius(rect);
			
			// With no pen and no brush nothing is drawn. A zero-height or zero-width rect with a
			// pen becomes a single line.
			if (s.Width <= 0 || s.Height <= 0) {
				// fast rectangle
				if (brush != null) {
					if (pen == null) {
						// no border, no smoothing
						var smoothing = graphics.Smooth;
						graphics.Smooth = SmoothFlags.None;
						graphics.PaintRectangle(brush,(System.Drawing.Pen)null,rect.X,rect.Y,rect.Width,rect.Height);
						graphics.Smooth = smoothing;
						return;
					}
					if (rect.Height == 1 || rect.Width == 1)
						return;
					graphics.PaintRectangle(brush,pen,rect.X,rect.Y,rect.Width,rect.Height);
				}
				else if (pen == null) {
					return;
				}

				// fast line
				if (rect.Height == 0) {
					graphics.DrawLine(pen,rect.X,rect.Y,rect.Right,rect.Y);
				}
				else if (rect.Width == 0) {
					graphics.DrawLine(pen,rect.X,rect.Y,rect.X,rect.Bottom);
				}
				else if (brush == null) {
					graphics.PaintRectangle((System.Drawing.Brush)null,pen,rect.X,rect.Y,rect.Width,rect.Height);
				}
				return;
			}

			// r is the rect inset by the radii, and its edges give the straight segments. r2 is
			// the box of one corner arc, moved to each corner in turn, clockwise from the
			// top-left. Example: rect (0,0,100,50) with radius 10x5 gives r (10,5,80,40) and r2
			// (0,0,20,10).
			var r = rect;
			r.Inflate(-s.Width,-s.Height);
			var r2 = new System.Drawing.RectangleF(rect.Location,new System.Drawing.SizeF(s.Width*2,s.Height*2));
			var g = new System.Drawing.Drawing2D.GraphicsPath();
			// Arc 1
			g.AddArc(r2,180,90);
			// Line
			g.AddLine(r.X,rect.Y,r.Right,rect.Y);
			// Arc 2
			r2.X = rect.Right-r2.Width;
			g.AddArc(r2,270,90);
			// Line
			g.AddLine(rect.Right,r.Y,rect.Right,r.Bottom);
			// Arc 3
			r2.Y = rect.Bottom-r2.Height;
			g.AddArc(r2,0,90);
			// Line
			g.AddLine(r.Right,rect.Bottom,r.X,rect.Bottom);
			// Arc 4
			r2.X = rect.X;
			g.AddArc(r2,90,90);

			g.CloseFigure();
			graphics.PaintPath(brush,pen,g);
			g.Dispose();
		}

		public override bool ParseValue(string name, string value) {
			switch (name) {
				case "RadiusX":
					m_radius.Width = VectorUtils.ParseFloat(value);
					break;
				case "RadiusY":
					m_radius.Height = VectorUtils.ParseFloat(value);
					break;
				default:
					return base.ParseValue(name, value);
			}
			return true;
		}

		public override bool SetValue(string name, object value) {
			switch (name) {
				case "RadiusX":
					m_radius.Width = (float)value;
					break;
				case "RadiusY":
					m_radius.Height = (float)value;
					break;
				default:
					return base.SetValue(name, value);
			}
			return true;
		}
	}
}
