/*
 * Declares the drawing surface that components paint and measure through. Callers such as PaintXP
 * and the helpers in GraphicsExExtensions make Paint and Draw calls on it with an optional brush
 * and pen. The implementation decides whether those calls reach the screen or only widen a
 * measured area. BuildPainter hands out a surface of the same kind that keeps its own picture for
 * saving, and CurrentHost supplies hot spots (title, link) for the objects being painted.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace SysaVo.WinForms.Internal
{
    /// <summary>
    /// The drawing surface used by the components. GraphicsEx paints through a GDI+ Graphics,
    /// MeasureBoundsGraphics only records the bounds of what would be painted. A null brush or pen
    /// in the Paint methods skips the fill or the outline.
    /// </summary>
    public interface IGraphicsEx : IDisposable
    {
        /// <summary>
        /// PaintXP draws its focus rectangle straight onto this Graphics through ControlPaint
        /// rather than through a call of this interface.
        /// </summary>
        Graphics Graphics { get; set; }

        SmoothFlags Smooth { get; set; }

        object CurrentObject { get; set; }

        IPaintDCHost CurrentHost { get; set; }

        GraphicsRegion Clip { get; set; }

        /// <summary>
        /// On MeasureBoundsGraphics the transform calls only change its Graphics, so the measured
        /// bounds stay in the coordinates given to the draw calls and ignore any rotation or
        /// scaling set here.
        /// </summary>
        Matrix Transform { get; set; }

        GraphicsCapabilities Capabilities { get; }

        string ExtraClass { get; set; }

        void BeginPaint(IntPtr hdc, Graphics graphics, Rectangle bounds, Rectangle clip, GraphicsPaintFlags flags);

        void EndPaint();

        /// <summary>
        /// Returns a surface of the given size that draws into its own image, which SaveImage can
        /// later write to a stream.
        /// </summary>
        IGraphicsExImage BuildPainter(Size size);

        void ChangeItem(GraphicsItem item, object value);

        bool StartEffect(string effectName);

        void EndEffect();

        void ReleaseObject();

        GraphicsRegion CreateRegion(RectangleF r);

        GraphicsRegion CreateRegion(GraphicsPath path);

        void MultiplyTransform(Matrix matrix, MatrixOrder matrixOrder);

        void RotateTransform(float angle, MatrixOrder matrixOrder);

        void ScaleTransform(float sx, float sy, MatrixOrder matrixOrder);

        void TranslateTransform(float dx, float dy, MatrixOrder matrixOrder);

        void ResetTransform();

        void SetOrigin(int x, int y);

        object Save();

        void Restore(object state);

        /// <summary>
        /// A maxWidth of 0 measures with no wrapping width; the two-argument MeasureString
        /// extension passes 0 and false.
        /// </summary>
        SizeF MeasureString(string s, Font font, int maxWidth, bool useCharacterRanges);

        float GetFontHeight(Font font);

        void PaintRectangle(Brush brush, Pen pen, Rectangle r);

        void PaintRectangle(Brush brush, Pen pen, RectangleF r);

        /// <summary>
        /// PaintXP passes r.Width - 1 and r.Height - 1 here, so a 1-pixel outline of a
        /// 20-pixel-wide r covers x to x+19 instead of one pixel past r.
        /// </summary>
        void PaintRectangle(Brush brush, Pen pen, int x, int y, int w, int h);

        void PaintRectangle(Brush brush, Pen pen, float x, float y, float w, float h);

        void PaintRectangles(Brush brush, Pen pen, Rectangle[] rects);

        void PaintPolygon(Brush brush, Pen pen, Point[] p);

        void PaintPolygon(Brush brush, Pen pen, PointF[] p);

        void PaintEllipse(Brush brush, Pen pen, int x, int y, int w, int h);

        void PaintEllipse(Brush brush, Pen pen, float x, float y, float w, float h);

        /// <summary>
        /// The measuring implementation counts the whole rectangle r whatever the start and sweep
        /// angles are.
        /// </summary>
        void PaintPie(Brush brush, Pen pen, Rectangle r, double startAngle, double sweepAngle);

        void PaintPath(Brush brush, Pen pen, GraphicsPath path);

        void DrawLine(Pen pen, int x, int y, int x2, int y2);

        void DrawLine(Pen pen, float x, float y, float x2, float y2);

        void DrawPolyLine(Pen pen, Point[] points);

        void DrawPolygonBorder(Pen pen, Point[] p);

        void DrawArc(Pen pen, int x, int y, int w, int h, double startAngle, double sweepAngle);

        void DrawArc(Pen pen, float x, float y, float w, float h, double startAngle, double sweepAngle);

        void DrawCurve(Pen pen, Point[] pt, int nStart, int nCount, float fTension);

        void DrawString(string s, Font font, Brush brush, RectangleF r, StringFormat format);

        void DrawString(string s, Font font, Brush brush, float x, float y, StringFormat format);

        void DrawString(string s, Font font, Brush brush, int x, int y, StringFormat format);

        void DrawStringAngle(string s, Font font, Brush brush, RectangleF rect, StringFormat format, float angle, PointF ptCenter);

        void DrawStringAngle(string s, Font font, Brush brush, PointF p, StringFormat format, float angle);

        /// <summary>
        /// MeasureBoundsGraphics picks the pivot from the alignment and calls the overload with
        /// ptCenter. For example, Center alignment on a rect with X 10 and Width 20 gives x = 10 +
        /// 21 / 2 = 20.5, while Near under right-to-left uses rect.Right.
        /// </summary>
        void DrawStringAngle(string s, Font font, Brush brush, RectangleF rect, StringFormat format, float angle);

        void DrawImage(Image image, float x, float y);

        void DrawImage(Image image, int x, int y);

        void DrawImage(Image image, RectangleF r);

        void DrawImage(Image image, float x, float y, RectangleF src);

        void DrawImage(Image image, int x, int y, Rectangle src);

        /// <summary>
        /// rTarget is where the image lands, and x, y, w, h pick the source area in graphicsUnit.
        /// PaintXP passes pixel cells of its strip, so index 2 with 16-pixel cells reads from
        /// source x 32.
        /// </summary>
        void DrawImage(Image image, RectangleF rTarget, float x, float y, float w, float h, GraphicsUnit graphicsUnit);

        void DrawImage(Image image, RectangleF rTarget, float x, float y, float w, float h, GraphicsUnit graphicsUnit, ImageAttributes imgAttr);

        void DrawImage(Image image, RectangleF rTarget, float x, float y, float w, float h, GraphicsUnit graphicsUnit, ImageAttributes imgAttr, string imageUrl);

        void DrawImage(Image image, Rectangle rTarget, int x, int y, int w, int h, GraphicsUnit graphicsUnit, ImageAttributes imgAttr);

        void RenderToolBarCommand(int commandId, ICommandContext context, Rectangle bounds);
    }

    /// <summary>
    /// A drawing surface that paints into its own image, which can then be saved.
    /// </summary>
    public interface IGraphicsExImage : IGraphicsEx
    {
        void SaveImage(System.IO.Stream stream, System.Drawing.Imaging.ImageFormat format);

        void SaveImage(System.IO.Stream stream, System.Drawing.Imaging.ImageCodecInfo codec, System.Drawing.Imaging.EncoderParameters parameters);
    }
}
