/*
 * Extends the brush trace for a radial brush: after the base output it adds the center, focus and
 * radius as text, and in graphics draws two circles about the center, a black one with the radius
 * GetNewRadius computes for the traced shape and a blue-violet one with the brush's own Radius.
 */
namespace DravoTec.WinForms.Gauge.VectorialEngine.Diagnostics
{
	using System;
	using SysaVo.WinForms.Internal;
	using System.Drawing;
	using System.Drawing.Drawing2D;

	internal sealed class RadialBrushTraceWriter : BrushTraceWriter
	{
		VectorialRadialBrush m_brush;

		public RadialBrushTraceWriter(VectorialRadialBrush brush) : base(brush) 
		{
			m_brush = brush;
		}

		protected override void ConsoleTrace(EngineTraceListener listener)
		{
			base.ConsoleTrace(listener);
			listener.Append("Center: " + m_brush.Center + Environment.NewLine);
			listener.Append("Focus: " + m_brush.Focus + Environment.NewLine);
			listener.Append("Radius: " + m_brush.Radius + Environment.NewLine);
		}

		protected override void GraphicsTrace(IGraphicsEx g)
		{
			base.GraphicsTrace(g);
			
			// Draw the entire circle of the radial brush
			float radius = m_brush.GetNewRadius(Shape);
			// Shape is null when no shape in the image uses this brush, and that null goes to
			// GetNewRadius.
			g.PaintEllipse(null, Pens.Black, m_brush.Center.X - radius, m_brush.Center.Y - radius,
				radius * 2, radius * 2);

			// Draw just the radius portion
			g.DrawArc(Pens.BlueViolet, m_brush.Center.X - m_brush.Radius, m_brush.Center.Y - m_brush.Radius,
				m_brush.Radius * 2, m_brush.Radius * 2, 0d, 360d);
		}
	}
}
