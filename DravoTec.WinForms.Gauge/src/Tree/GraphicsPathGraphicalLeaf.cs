/*
 * Fills a GraphicsPath with a solid colour at a fixed alpha. The leaf takes ownership of the path
 * and disposes it in Dispose.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

using DravoTec.WinForms.Gauge.HitDetection;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree
{
    internal sealed class GraphicsPathGraphicalLeaf : GraphicalLeaf
    {
        private readonly Color m_color;
        private readonly GraphicsPath m_path;
        /// <summary>
        /// Used as the alpha of Color.FromArgb, so it must lie between 0 and 255. Otherwise
        /// FromArgb throws during PostDraw.
        /// </summary>
        private readonly int m_transparency;

        public GraphicsPathGraphicalLeaf(GraphicsPath path, Color color, int transparency)
        {
            m_path = path;
            m_color = color;
            m_transparency = transparency;
        }

        /// <summary>
        /// The path passed to the constructor is disposed here, so callers must not dispose it or
        /// use it after this leaf is disposed.
        /// </summary>
        public override void Dispose()
        {
            m_path.Dispose();
            base.Dispose();
        }

        protected override void PostDraw(IGraphicsEx g)
        {
            using (Brush br = new SolidBrush(Color.FromArgb(m_transparency, m_color)))
            {
                g.PaintPath(br, null, m_path);
            }
        }
    }
}
