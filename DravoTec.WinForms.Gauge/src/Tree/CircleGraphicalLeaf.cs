/*
 * Outlines the ellipse inscribed in m_rect with a thin, mostly transparent pen: alpha 50 of 255
 * and width 0.05 in the current world units.
 */
using System.Drawing;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree
{
    internal sealed class CircleGraphicalLeaf : GraphicalLeaf
    {
        private RectangleF m_rect;
        private Color m_color;

        public CircleGraphicalLeaf(RectangleF rect, Color color)
        {
            m_rect = rect;
            m_color = color;
        }

        protected override void PostDraw(IGraphicsEx g)
        {
            using(Pen circlePen = new Pen(Color.FromArgb(50, m_color), .05f))
            {
				// A 0 to 360 degree sweep draws the whole closed outline.
				g.DrawArc(circlePen, m_rect.X, m_rect.Y, m_rect.Width, m_rect.Height, 0d, 360d);
            }
        }
    }
}
