using System.Drawing;

namespace SysaVo.WinForms.Internal
{
    /// <summary>
    /// The Graphics-style calls made on an <see cref="IGraphicsEx"/> by the category bar: each one
    /// is the matching Paint call with only a brush (fill) or only a pen (outline).
    /// </summary>
    public static class GraphicsExExtensions
    {
        public static void FillRectangle(this IGraphicsEx g, Brush brush, Rectangle r)
        {
            g.PaintRectangle(brush, null, r);
        }

        public static void DrawRectangle(this IGraphicsEx g, Pen pen, int x, int y, int w, int h)
        {
            g.PaintRectangle(null, pen, x, y, w, h);
        }

        public static void FillPolygon(this IGraphicsEx g, Brush brush, Point[] points)
        {
            g.PaintPolygon(brush, null, points);
        }

        public static void DrawPolygon(this IGraphicsEx g, Pen pen, Point[] points)
        {
            g.PaintPolygon(null, pen, points);
        }

        /// <summary>
        /// Measures without a wrapping width (maxWidth 0) and without character ranges.
        /// </summary>
        public static SizeF MeasureString(this IGraphicsEx g, string s, Font font)
        {
            return g.MeasureString(s, font, 0, false);
        }
    }
}
