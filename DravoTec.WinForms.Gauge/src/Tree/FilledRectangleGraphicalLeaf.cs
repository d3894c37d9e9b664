/*
 * Fills a rectangle with a solid colour taken from an IColorable at each draw. The colour can
 * therefore change between redraws without rebuilding the leaf. The full constructor also attaches
 * a hit-test target.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.HitDetection;

namespace DravoTec.WinForms.Gauge.Tree
{
    internal sealed class FilledRectangleGraphicalLeaf : GraphicalLeaf
    {
        private readonly IColorable m_color;
        private readonly RectangleF m_rect;

        public FilledRectangleGraphicalLeaf(RectangleF rect, IHitTestTarget target, IColorable color)
            : base(target)
        {
            m_rect = rect;
            m_color = color;
        }

        /// <summary>
        /// Convenience form with no hit-test target and a fixed colour.
        /// NullHitTestTarget.NullTarget is used, and the colour is wrapped in a new ColorState.
        /// </summary>
        public FilledRectangleGraphicalLeaf(RectangleF rect, Color color)
            : this(rect, NullHitTestTarget.NullTarget, new ColorState(color))
        { }

        protected override void PostDraw(IGraphicsEx g)
        {
            // AppliedColor is read at draw time rather than cached, so a colour change shows on
            // the next redraw.
            Color color = m_color.AppliedColor;
            using (Brush br = new SolidBrush(color))
            {
                g.PaintRectangle(br, null, m_rect.X, m_rect.Y, m_rect.Width, m_rect.Height);
            }
        }
    }
}
