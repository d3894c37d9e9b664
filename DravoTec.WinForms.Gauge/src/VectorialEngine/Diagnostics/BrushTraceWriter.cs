/*
 * Writes diagnostics for one gradient brush to a trace listener: text lines, a drawing of the
 * gradient on the listener's graphics, or both, as the listener's trace flags select. Trace first
 * scans the listener's image for the shape whose brush name equals the brush id and keeps it in
 * m_shape. ConsoleTrace and GraphicsTrace then pass that shape to the brush's start/end and
 * color-blend computations, so they depend on Trace having run first. Derived writers override the
 * two virtual methods to add brush-specific output after the base output.
 */
namespace DravoTec.WinForms.Gauge.VectorialEngine.Diagnostics
{
	using System;
	using System.Drawing;
	using System.Drawing.Drawing2D;
	using SysaVo.WinForms.Internal;

	internal abstract class BrushTraceWriter : IEngineTraceWriter
	{
		/// <summary>
		/// Assigned only in Trace; it stays null when no shape in the image uses this brush, and is
		/// then passed as null to the brush computations.
		/// </summary>
		VectorialShape m_shape;
		VectorialBrush m_brush;

		public BrushTraceWriter(VectorialBrush brush)
		{
			m_brush = brush;
		}

		protected VectorialShape Shape { get { return m_shape; } }

		/// <summary>
		/// Prints a count line, then a Color line and a Position line per entry. Positions is
		/// indexed with the Colors index, so it must be at least as long as Colors; a two-stop
		/// blend gives one count line and four entry lines.
		/// </summary>
		protected static void ConsoleTraceColorBlend(EngineTraceListener listener, ColorBlend colorBlend)
		{
			listener.Append("Color Blend - Count: " + colorBlend.Colors.Length + Environment.NewLine);
			for (int i = 0; i < colorBlend.Colors.Length; i++)
			{
				Color color = colorBlend.Colors[i];
				listener.Append(String.Format("Color[{0}]: {1} ({2})", i, ColorTranslator.ToHtml(color), color));
				listener.Append(Environment.NewLine);
				
				listener.Append(String.Format("Position[{0}]: {1}", i, colorBlend.Positions[i]));
				listener.Append(Environment.NewLine);
			}
		}

		/// <summary>
		/// Maps unit space onto the adjusted gradient axis by translating to the adjusted start,
		/// rotating to the axis angle and scaling by the axis length, so x from 0 to 1 spans
		/// adjusted start to adjusted end. Example: adjusted start (10,10) and end (10,60) give an
		/// angle of 90 degrees and a scale of 50.
		/// </summary>
		protected void GraphicsTraceColorBlend(IGraphicsEx g)
		{
			PointF start = m_brush.Start;
			PointF end = m_brush.End;
			PointF offsetStart, offsetEnd;
			m_brush.ComputeAdjustedStartAndEndPoints(m_shape, out offsetStart, out offsetEnd);
			object state = g.Save();
			g.TranslateTransform(offsetStart.X, offsetStart.Y, MatrixOrder.Prepend);
			// AngleInRadian returns radians while RotateTransform takes degrees; it throws
			// ArgumentException if the two adjusted points coincide.
			float angle = (float)(EngineUtils.AngleInRadian(offsetStart, offsetEnd) * 180/Math.PI);
			g.RotateTransform(angle, MatrixOrder.Prepend);

			float length = EngineUtils.Distance(offsetStart, offsetEnd);
			g.ScaleTransform(length, length, MatrixOrder.Prepend);

			ColorBlend blend = m_brush.CreateAdjustedColorBlend(m_shape, 0, null);
			// White backing bar, 0.06 high in unit space and centered on the axis, slightly taller
			// than the 0.05-high segment boxes drawn on it.
			g.PaintRectangle(Brushes.White, null, new RectangleF(new PointF(0, -0.03f), new SizeF(1, 0.06f)));

			// One pass per pair of neighbouring stops: the box from stop i to stop i+1 is filled
			// with the later color, and a triangle from stop i to the box's midpoint is filled
			// with the earlier color.
			for (int i = 0; i < blend.Colors.Length - 1; i++)
			{
				RectangleF rect = new RectangleF(new PointF(blend.Positions[i], -0.025f),
					new SizeF(blend.Positions[i + 1] - blend.Positions[i], 0.05f));

				// Pen width and font size are divided by the axis length so that, after the scale
				// transform, they come out at 1 and 10 units of the untransformed space.
				Pen redPen = new Pen(Color.Red, 1 / length);
				Brush blackBrush = new SolidBrush(Color.FromArgb(255, blend.Colors[i]));
				Brush whiteBrush = new SolidBrush(Color.FromArgb(255, blend.Colors[i + 1]));
				g.PaintRectangle(whiteBrush, null, rect);
				
				GraphicsPath path = new GraphicsPath();
				float xMiddle = (blend.Positions[i + 1] - blend.Positions[i])/2 + blend.Positions[i];
				path.AddLines(new PointF[] 
							  {
								  new PointF(blend.Positions[i], -0.025f),
								  new PointF(blend.Positions[i], 0.025f),
								  new PointF(xMiddle, 0)
							  });
				path.CloseFigure();
				g.PaintPath(blackBrush, null, path);	
				g.PaintRectangle(null, redPen, rect.X, rect.Y, rect.Width, rect.Height);
				g.PaintPath(null, redPen, path);
				
				StringFormat format = new StringFormat();
				Font font = new Font(FontFamily.GenericMonospace, 10/length);
				format.Alignment = StringAlignment.Center;
				format.LineAlignment = StringAlignment.Center;
				// The stop index is centered on the stop's own position on the axis.
				g.DrawString(i.ToString(), font, Brushes.Black, blend.Positions[i], 0, format);
				font.Dispose();
				format.Dispose();

				redPen.Dispose();
				path.Dispose();
				blackBrush.Dispose();
				whiteBrush.Dispose();
			}

			// Restoring before the crosses draws them in the original coordinates: small crosses
			// mark the brush's own start (black) and end (green), larger crosses the adjusted
			// points.
			g.Restore(state);
			EngineUtils.DrawCross(g, start, 10.0f, Color.Black);
			EngineUtils.DrawCross(g, offsetStart, 20.0f, Color.Black);
			EngineUtils.DrawCross(g, end, 10.0f, Color.Green);
			EngineUtils.DrawCross(g, offsetEnd, 20.0f, Color.Green);
		}

		/// <summary>
		/// Used to override when a trace of a derived class has to be printed.
		/// </summary>
		/// <param name="listener">The trace listener.</param>
		protected virtual void ConsoleTrace(EngineTraceListener listener)
		{
			// Matrix
			using (Matrix m = m_brush.GetTransformCopy())
			{
				listener.Append("Matrix: ");
				// A null transform copy prints "null"; otherwise the six matrix elements are
				// printed, each followed by a comma.
				if (m == null)
					listener.Append("null" + Environment.NewLine);
				else
				{
					foreach (float elem in m.Elements)
						listener.Append(elem + ",");

					listener.Append(Environment.NewLine);
				}
			}

			listener.AppendLine("Start: " + m_brush.Start);
			listener.AppendLine("End: " + m_brush.End);
			PointF offsetStart, offsetEnd;
			// The adjusted points are printed only when the computation reports success.
			if (m_brush.ComputeAdjustedStartAndEndPoints(m_shape, out offsetStart, out offsetEnd))
			{
				listener.AppendLine(String.Format("AdjustedStart: {0}", offsetStart));
				listener.AppendLine(String.Format("AdjustedEnd: {0}", offsetEnd));
			}

			listener.AppendSeparator();
			// The blend before and after adjustment are printed one after the other, each after a
			// separator, so the two can be compared.
			ColorBlend nonAdjust = m_brush.CreateNonAdjustedColorBlend(m_shape);
			listener.AppendLine("Non-Adjusted Color Blend:");
			ConsoleTraceColorBlend(listener, nonAdjust);

			listener.AppendSeparator();
			listener.AppendLine("Adjusted Color Blend:");
			ColorBlend blend = m_brush.CreateAdjustedColorBlend(m_shape);
			ConsoleTraceColorBlend(listener, blend);
		}

		protected virtual void GraphicsTrace(IGraphicsEx g)
		{
			GraphicsTraceColorBlend(g);
		}

		#region IEngineTraceWriter Members

		public void Trace(EngineTraceListener listener)
		{
			foreach (VectorialShape shape in listener.Image.Shapes)
			{
				// A second matching shape throws; since m_shape is never reset, a second Trace
				// call on the same writer throws as well once a shape has been found.
				if (shape.BrushName == m_brush.Id)
				{
					if (m_shape != null)
						throw new NotImplementedException("A brush cannot be associated to different shapes.");

					m_shape = shape;
				}
			}

			// The flags are tested separately, so a listener with both Console and Graphics set
			// gets text output first, then drawing.
			if ((listener.TraceType & EngineOutputTraceType.Console) != 0)
				ConsoleTrace(listener);

			if ((listener.TraceType & EngineOutputTraceType.Graphics) != 0)
				GraphicsTrace(listener.Graphics);
		}

		#endregion
	}
}
