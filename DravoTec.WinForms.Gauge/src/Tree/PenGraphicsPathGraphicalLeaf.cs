/*
 * Strokes a GraphicsPath with a pen of fixed colour and thickness, and attaches a hit-test target
 * through the base constructor. The leaf owns the path and disposes it in Dispose.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using DravoTec.WinForms.Gauge.HitDetection;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal sealed class PenGraphicsPathGraphicalLeaf : GraphicalLeaf
	{
		private readonly Color m_color;
		private readonly GraphicsPath m_path;
		private readonly float m_thickness;

		public PenGraphicsPathGraphicalLeaf(IHitTestTarget target, GraphicsPath path, Color color, float thickness)
			: base(target)
		{
			m_path = path;
			m_color = color;
			m_thickness = thickness;
		}

		/// <summary>
		/// Disposes the path given to the constructor, so callers must not use that path
		/// afterwards.
		/// </summary>
		public override void Dispose()
		{
			m_path.Dispose();
		}

		protected override void PostDraw(IGraphicsEx g)
		{
			using (Pen pen = new Pen(m_color, m_thickness))
			{
				// Only a pen is supplied, with no brush.
				g.PaintPath(null, pen, m_path);
			}
		}
	}
}
