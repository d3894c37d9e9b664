/*
 * Draws a cross marker by passing its stored centre, size and colour to EngineUtils.DrawCross on
 * each PostDraw. All three values are fixed at construction and cannot change afterwards.
 */
using System.Drawing;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge.Tree
{
    internal sealed class CrossGraphicalLeaf : GraphicalLeaf
    {
        private readonly Color m_color;
        private readonly float m_crossSize;
        private readonly PointF m_center;

        public CrossGraphicalLeaf(PointF center, float crossSize, Color color)
        {
            m_center = center;
            m_crossSize = crossSize;
            m_color = color;
        }

        protected override void PostDraw(IGraphicsEx g)
        {
            // The cross is drawn in whatever transform the graphics object currently holds.
            EngineUtils.DrawCross(g, m_center, m_crossSize, m_color);
        }
    }
}
