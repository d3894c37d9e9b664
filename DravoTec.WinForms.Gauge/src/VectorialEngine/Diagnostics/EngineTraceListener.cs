/*
 * Collects trace output for one VectorialImage: text goes into a StringBuilder read back through
 * Output, and drawing goes to an optional IGraphicsEx, each allowed only when its flag is set in
 * the trace type. CreateWriter picks a writer by the target's runtime type, and the writer's Trace
 * receives this listener.
 */
namespace DravoTec.WinForms.Gauge.VectorialEngine.Diagnostics
{
	using System;
	using System.Drawing;
	using System.Text;
	using SysaVo.WinForms.Internal;

	internal class EngineTraceListener
	{
		VectorialImage m_image;
		StringBuilder m_output;
		IGraphicsEx m_graphics;
		EngineOutputTraceType m_traceType;

		/// <summary>
		/// Console-only listener with no graphics.
		/// </summary>
		public EngineTraceListener(VectorialImage image) :
			this(image, null, EngineOutputTraceType.Console) {}

		public EngineTraceListener(VectorialImage image, IGraphicsEx graphics, EngineOutputTraceType traceType)
		{
			m_graphics = graphics;
			m_output = new StringBuilder();
			m_image = image;
			m_traceType = traceType;
		}

		public EngineOutputTraceType TraceType { get { return m_traceType; } }

		public VectorialImage Image { get { return m_image; } }

		public string Output { get { return m_output.ToString(); } }

		public void Append(string appendString)
		{
			// AppendLine and AppendSeparator go through Append, so they also throw when the
			// Console flag is missing.
			if ((TraceType & EngineOutputTraceType.Console) == 0)
				throw new InvalidOperationException();

			m_output.Append(appendString);
		}

		public void AppendLine(string appendLine)
		{
			Append(appendLine);
			Append(Environment.NewLine);
		}

		public void AppendSeparator()
		{
			AppendLine("=======================");
		}

		public IGraphicsEx Graphics
		{
			get 
			{
				// The Graphics flag being set does not guarantee a value; it returns whatever
				// graphics the constructor got, which may be null.
				if ((TraceType & EngineOutputTraceType.Graphics) == 0)
					throw new InvalidOperationException();

				return m_graphics;
			}
		}

		public static IEngineTraceWriter CreateWriter(object target)
		{
			IEngineTraceWriter result = null;
			// Shapes are checked first, then linear and radial brushes; any other type, and null,
			// throws ArgumentException.
			if (target is VectorialShape)
				result = new ShapeTraceWriter((VectorialShape)target);
			else if (target is VectorialLinearBrush)
				result = new LinearBrushTraceWriter((VectorialLinearBrush)target);
			else if (target is VectorialRadialBrush)
				result = new RadialBrushTraceWriter((VectorialRadialBrush)target);
			else
				throw new ArgumentException("The target is not a valid type.");

			return result;
		}
	}
}
