/*
 * Draws a straight segment between two fixed points with a thin, mostly transparent black pen:
 * alpha 50 and width 0.05 in current world units.
 */
using System.Drawing;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree
{
    internal sealed class LineGraphicalLeaf : GraphicalLeaf
    {
        private PointF m_pt1;
        private PointF m_pt2;

        public LineGraphicalLeaf(PointF pt1, PointF pt2)
        {
            m_pt1 = pt1;
            m_pt2 = pt2;
        }

        protected override void PostDraw(IGraphicsEx g)
        {
            using(Pen penLine = new Pen(Color.FromArgb(50, Color.Black), .05f))
            {
				g.DrawLine(penLine, m_pt1.X, m_pt1.Y, m_pt2.X, m_pt2.Y);
            }
        }
    }
}
