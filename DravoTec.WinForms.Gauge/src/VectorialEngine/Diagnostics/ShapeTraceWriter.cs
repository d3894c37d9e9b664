/*
 * Traces a single shape: as text it prints the shape's drawing properties one per line, and as
 * graphics it outlines the shape's bounds with a dashed salmon pen 3 wide. Unlike the brush
 * writers it needs no scan of the image, and the listener's flags decide which output is produced.
 */
namespace DravoTec.WinForms.Gauge.VectorialEngine.Diagnostics
{
	using System;
	using System.Drawing;
	using System.Drawing.Drawing2D;
	using SysaVo.WinForms.Internal;

	internal class ShapeTraceWriter : IEngineTraceWriter
	{
		VectorialShape m_shape;

		public ShapeTraceWriter(VectorialShape shape)
		{
			m_shape = shape;
		}

		void ConsoleTrace(EngineTraceListener listener)
		{
			listener.Append("Bounds: " + m_shape.Bounds + Environment.NewLine);
			listener.Append("Opacity: " + m_shape.Opacity.Value + Environment.NewLine);
			listener.Append("Color: " + m_shape.Color + Environment.NewLine);
			// A missing brush name prints "null" and a missing pen prints "None"; otherwise the
			// pen shows as an HTML color plus its thickness.
			listener.Append("Brush: " + (m_shape.BrushName != null ? m_shape.BrushName : "null") + Environment.NewLine);
			listener.AppendLine("Mask: " + m_shape.Masks);
			listener.AppendLine("Pen: " + (m_shape.Pen == null ? "None" : String.Format("{0} (Thickness: {1})", ColorTranslator.ToHtml(m_shape.Pen.Color), m_shape.Pen.Thickness)));
			listener.AppendLine("BlendingMode: " + m_shape.BlendingMode);
			listener.AppendLine("Flags:" + m_shape.Flags);
		}

		void GraphicsTrace(IGraphicsEx g)
		{
			// The pen is created per call and disposed right after the single rectangle is drawn.
			Pen pen = new Pen(Color.Salmon, 3);
			pen.DashStyle = DashStyle.Dash;
			g.PaintRectangle(null, pen, m_shape.Bounds);
			pen.Dispose();
		}

		#region IEngineTraceWriter Members

		public void Trace(EngineTraceListener listener)
		{
			if ((listener.TraceType & EngineOutputTraceType.Console) != 0)
				ConsoleTrace(listener);

			if ((listener.TraceType & EngineOutputTraceType.Graphics) != 0)
				GraphicsTrace(listener.Graphics);
		}

		#endregion
	}
}
