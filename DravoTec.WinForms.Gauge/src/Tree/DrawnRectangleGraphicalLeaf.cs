/*
 * Outlines a rectangle with a coloured pen whose dash style and alpha are chosen at construction.
 * Shorter constructors chain to the full one, and no brush is ever supplied, so only the border is
 * painted.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal sealed class DrawnRectangleGraphicalLeaf : GraphicalLeaf
	{
		private readonly Color m_color;
		private readonly RectangleF m_rect;
		private readonly float m_thickness;
		private readonly DashStyle m_style;
		private readonly byte m_transparency;

		/// <summary>
		/// Defaults to a solid line. It then chains on, so transparency also defaults to 50.
		/// </summary>
		public DrawnRectangleGraphicalLeaf(
			RectangleF rect,
			Color color,
			float thickness
			)
			: this(
			rect,
			color,
			thickness,
			DashStyle.Solid
			)
		{
		}

		/// <summary>
		/// Defaults the alpha to 50 of 255, which gives a faint outline.
		/// </summary>
		public DrawnRectangleGraphicalLeaf(
			RectangleF rect,
			Color color,
			float thickness,
			DashStyle style
			)
			: this(rect, color, thickness, style, 50)
		{
		}

		public DrawnRectangleGraphicalLeaf(
			RectangleF rect,
			Color color,
			float thickness,
			DashStyle style,
			byte transparency
			)
		{
			m_rect = rect;
			m_color = color;
			m_thickness = thickness;
			m_style = style;
			m_transparency = transparency;
		}

		protected override void PostDraw(IGraphicsEx g)
		{
			// The transparency replaces the alpha of m_color. For example, an opaque red with
			// transparency 50 draws at alpha 50.
			using(Pen pen = new Pen(Color.FromArgb(m_transparency, m_color), m_thickness))
			{
				pen.DashStyle = m_style;
				g.PaintRectangle(null, pen, m_rect.X, m_rect.Y, m_rect.Width, m_rect.Height);
			}
		}
	}
}
