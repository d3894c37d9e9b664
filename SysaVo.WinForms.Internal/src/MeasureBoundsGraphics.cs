/*
 * Stands in for a real drawing surface: each paint call records the area it would cover instead of
 * drawing, so after a layout pass Bounds holds the union of everything painted. Shape calls pass
 * points or rectangles to the MeasureRectangle overloads, which all lead into the integer point
 * version that grows one shared Rectangle. Text calls first measure the string on a measuring
 * Graphics created on first use, then place that box by its alignment. ResetBounds clears the
 * union between passes. Transform, clip and state calls go to the measuring Graphics, but recorded
 * coordinates are taken exactly as passed.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace SysaVo.WinForms.Internal
{
	public sealed partial class MeasureBoundsGraphics : IGraphicsEx
	{
		#region Construction/destruction/initialization
		public MeasureBoundsGraphics()
		{
		}
		#endregion

	    #region Rectangle measuring
        /// <summary>
        /// Adds the top-left and bottom-right corners, so the point-growing logic below covers the
        /// whole extent.
        /// </summary>
        private void MeasureRectangle(int x, int y, int w, int h)
        {
            MeasureRectangle(x, y);
            MeasureRectangle(x + w, y + h);
        }

        private void MeasureRectangle(float x, float y, float w, float h)
        {
            MeasureRectangle(x, y);
            MeasureRectangle(x + w, y + h);
        }

        private void MeasureRectangle(Rectangle r)
        {
            MeasureRectangle(r.X, r.Y);
            MeasureRectangle(r.Right, r.Bottom);
        }

        private void MeasureRectangle(RectangleF r)
        {
            MeasureRectangle(r.X, r.Y);
            MeasureRectangle(r.Right, r.Bottom);
        }

        private void MeasureRectangle(Point p)
        {
            MeasureRectangle(p.X, p.Y);
        }

        private void MeasureRectangle(PointF p)
        {
            MeasureRectangle(p.X, p.Y);
        }

        /// <summary>
        /// The casts truncate toward zero, so 3.7 becomes 3 and -1.5 becomes -1; fractional extents
        /// are not rounded outward.
        /// </summary>
        private void MeasureRectangle(float x, float y)
        {
		    MeasureRectangle((int)x, (int)y);
        }

        /// <summary>
        /// Grows bounds to include the point. An all-zero Rectangle counts as empty, so the first
        /// point seeds a 1x1 box, and later points push an edge out until Right or Bottom equals
        /// the point. Example: a first point (5,5) gives X=5, Y=5, W=1, H=1; then (10,2) makes H=4,
        /// Y=2 and W=5, so Right=10.
        /// </summary>
        private void MeasureRectangle(int x, int y)
        {
            if (bounds.IsEmpty)
            {
                bounds = new Rectangle(x, y, 1, 1);
                return;
            }
            if (x < bounds.X)
            {
                bounds.Width += bounds.X - x;
                bounds.X = x;
            }
            if (y < bounds.Y)
            {
                bounds.Height += bounds.Y - y;
                bounds.Y = y;
            }
            if (x > bounds.Right)
                bounds.Width += x - bounds.Right;
            if (y > bounds.Bottom)
                bounds.Height += y - bounds.Bottom;
        }
        #endregion

        /// <summary>
        /// The union of all measured output since construction or the last ResetBounds; it is
        /// Rectangle.Empty if nothing has been measured.
        /// </summary>
        public Rectangle Bounds { get { return bounds; } }
	    private Rectangle bounds = Rectangle.Empty;

	    public void ResetBounds()
	    {
            bounds = Rectangle.Empty;
	    }
	    
		#region IGraphicsEx Members

		/// <summary>
		/// Created on first read through GraphicsEx.CreateMeasuringGraphics and reused after that;
		/// the setter works on that helper, so a read has to come first.
		/// </summary>
		public System.Drawing.Graphics Graphics 
		{ 
			get 
			{
				if (gsGraphics == null)
				    gsGraphics = GraphicsEx.CreateMeasuringGraphics();
			    return gsGraphics.Graphics;
			} 
			set
			{
			    gsGraphics.Graphics = value;
			}
		}
		
		private IGraphicsEx gsGraphics;

		/// <summary>
		/// Releases the measuring helper only if Graphics was ever read.
		/// </summary>
		public void Dispose()
		{
		    if (gsGraphics != null)
		        gsGraphics.Dispose();
		}
		
		public void PaintRectangle(Brush brush, Pen pen, Rectangle r)
		{
			MeasureRectangle(r);
		}

		public void PaintRectangle(Brush brush, Pen pen, RectangleF r)
		{
			MeasureRectangle(r);
		}

		/// <summary>
		/// A maxWidth of 0 measures with no wrap width; any other value wraps the text at that
		/// width.
		/// </summary>
		public SizeF MeasureString(string s, Font font, int maxWidth, bool useCharacterRanges)
		{
			if (maxWidth == 0)
				return Graphics.MeasureString(s, font);
			return Graphics.MeasureString(s, font, maxWidth);
		}

		public void DrawLine(Pen pen, int x, int y, int x2, int y2)
		{
			MeasureRectangle(x, y);
			MeasureRectangle(x2, y2);
		}

		public void DrawLine(Pen pen, float x, float y, float x2, float y2)
		{
			MeasureRectangle(x, y);
			MeasureRectangle(x2, y2);
		}

		/// <summary>
		/// Each Point converts to PointF and is truncated back to the same integers.
		/// </summary>
		public void DrawPolyLine(Pen pen, Point[] points)
		{
			foreach (PointF p in points)
			{
				MeasureRectangle(p);
			}
		}

		public void PaintRectangle(Brush brush, Pen pen, int x, int y, int w, int h)
		{
			MeasureRectangle(x, y, w, h);
		}

		public void PaintRectangle(Brush brush, Pen pen, float x, float y, float w, float h)
		{
			MeasureRectangle(x, y, w, h);
		}

		public void PaintRectangles(Brush brush, Pen pen, Rectangle[] rects)
		{
			foreach (Rectangle r in rects)
			{
				MeasureRectangle(r);
			}
		}


		public float GetFontHeight(Font font)
		{
			return font.GetHeight(Graphics);
		}

		public void DrawString(string s, Font font, Brush brush, System.Drawing.RectangleF r, StringFormat format)
		{
			SizeF size = Graphics.MeasureString(s, font, r.Size, format);
            // The rectangle's own size also limits how the text wraps.
            PointF anchor = AlignedAnchor(r, format);
            // The anchor, not r's corner, is passed so that MeasureString subtracts the right
            // share of the size: with Far alignment the anchor is r.Right, and subtracting the
            // width puts the box flush against the right edge.
            MeasureString(anchor.X, anchor.Y, size, format.Alignment, format.LineAlignment);
		}

		/// <summary>
		/// The rectangle's point that matches the format's alignment, around which the text is placed.
		/// </summary>
		private static PointF AlignedAnchor(RectangleF r, StringFormat format)
		{
			// Near picks the left or top edge, Far the right or bottom edge, and Center the
			// middle. For example, r = (10,0,100,20) with Center alignment gives ax = 60.
			float ax = format.Alignment == StringAlignment.Near ? r.X : format.Alignment == StringAlignment.Far ? r.Right : r.X + r.Width / 2;
			float ay = format.LineAlignment == StringAlignment.Near ? r.Y : format.LineAlignment == StringAlignment.Far ? r.Bottom : r.Y + r.Height / 2;
			return new PointF(ax, ay);
		}

		public void DrawString(string s, Font font, Brush brush, float x, float y, StringFormat format)
		{
			// Here (x,y) is already the anchor point, so the text box is placed relative to it
			// directly.
			SizeF size = Graphics.MeasureString(s, font, new PointF(x, y), format);
            MeasureString(x, y, size, format.Alignment, format.LineAlignment);
		}

		public void DrawString(string s, Font font, Brush brush, int x, int y, StringFormat format)
		{
			SizeF size = Graphics.MeasureString(s, font, new PointF(x, y), format);
            MeasureString(x, y, size, format.Alignment, format.LineAlignment);
		}

	    private void MeasureString(float x, float y, SizeF sz, StringAlignment alignment, StringAlignment lineAlignment)
	    {
	        MeasureString((int) x, (int) y, sz.ToSize(), alignment, lineAlignment);
	    }

        /// <summary>
        /// Places a box of size sz relative to the anchor (x,y). Center uses (size+1)/2, so odd
        /// sizes lean up and left: width 7 at x=10 gives X=6 and covers 6 to 13.
        /// </summary>
        private void MeasureString(int x, int y, Size sz, StringAlignment alignment, StringAlignment lineAlignment)
        {
            Rectangle r = new Rectangle(x, y, sz.Width, sz.Height);

            if (lineAlignment == StringAlignment.Near)
                r.Y = y;
            else if (lineAlignment == StringAlignment.Far)
                r.Y = y - sz.Height;
            else /* (lineAlignment == StringAlignment.Center) */
                r.Y = y - (sz.Height + 1) / 2;

            if (alignment == StringAlignment.Near)
                r.X = x;
            else if (alignment == StringAlignment.Far)
                r.X = x - sz.Width;
            else /* (alignment == StringAlignment.Center) */
                r.X = x - (sz.Width + 1) / 2;

            MeasureRectangle(r);
        }

		#region Rotated strings support
		/// <summary>
		/// Measures the text's unrotated box around the aligned anchor, rotates its four corners by
		/// angle about ptCenter, and records the rotated corners so the bounds cover the tilted
		/// text.
		/// </summary>
		public void DrawStringAngle(string s, System.Drawing.Font font, System.Drawing.Brush brush, System.Drawing.RectangleF rect, StringFormat format, float angle, System.Drawing.PointF ptCenter)
		{
			PointF anchor = AlignedAnchor(rect, format);
			Point ptTemp = new Point((int)anchor.X, (int)anchor.Y);
			Size sz;
			// A zero width means no wrap limit; otherwise the rectangle's width sets the wrap
			// width.
			if (rect.Width == 0)
			{
				SizeF szTemp = Graphics.MeasureString(s, font);
			    sz = szTemp.ToSize();
			}
			else
			{
				SizeF szTemp = Graphics.MeasureString(s, font, (int)rect.Width);
                sz = szTemp.ToSize();
			}


			Rectangle rectBound;
			GetTextBoundingRectangle(ptTemp, sz, format.Alignment, format.LineAlignment, out rectBound);

			// Matrix calls prepend by default, so each point is rotated first and translated by
			// ptCenter second. The Offset below shifts the box so that ptCenter sits at the origin
			// during that rotation.
			Matrix matrix = new Matrix();
			matrix.Translate(ptCenter.X, ptCenter.Y);
			matrix.Rotate(angle);
			rectBound.Offset((int)(-ptCenter.X), (int)(-ptCenter.Y));
			Point[] points = new Point[] {
											 rectBound.Location,
											 new Point(rectBound.X + rectBound.Width, rectBound.Y),
											 new Point(rectBound.X, rectBound.Y + rectBound.Height),
											 new Point(rectBound.X + rectBound.Width, rectBound.Y + rectBound.Height)};
			// An array of Point comes back as integer points.
			matrix.TransformPoints(points);


			foreach (Point p in points)
			{
				MeasureRectangle(p);
			}
		}

		/// <summary>
		/// Builds the text box around the origin by alignment, with no wrap width, then rotates it
		/// by angle and moves it to p, so p acts as the anchor.
		/// </summary>
		public void DrawStringAngle(string s, System.Drawing.Font font, System.Drawing.Brush brush, System.Drawing.PointF p, StringFormat format, float angle)
		{
			Point ptTemp = new Point(0, 0);
			SizeF szTemp = Graphics.MeasureString(s, font);
			Size sz = szTemp.ToSize();

			Rectangle rect;
			GetTextBoundingRectangle(ptTemp, sz, format.Alignment, format.LineAlignment, out rect);
			Point[] origPoints;
			origPoints = new Point[] {
										 rect.Location,
										 new Point(rect.X + rect.Width, rect.Y),
										 new Point(rect.X, rect.Y + rect.Height),
										 new Point(rect.X + rect.Width, rect.Y + rect.Height)};

			Matrix matrix = new Matrix();
			matrix.Translate(p.X, p.Y);
			matrix.Rotate(angle);
			matrix.TransformPoints(origPoints);

			foreach (Point pp in origPoints)
			{
				MeasureRectangle(pp);
			}
		}
		
		/// <summary>
		/// Uses the same placement rule as the private MeasureString and is static so the
		/// rotated-text paths can share it; any alignment other than Near or Far is treated as
		/// Center.
		/// </summary>
		public static void GetTextBoundingRectangle(Point pt, Size sz, StringAlignment alignment, StringAlignment lineAlignment, out Rectangle boundingRectangle)
		{
			boundingRectangle = new Rectangle(0, 0, sz.Width, sz.Height);
			switch (alignment)
			{
				case StringAlignment.Near:
					boundingRectangle.X = pt.X;
					break;
				case StringAlignment.Far:
					boundingRectangle.X = pt.X - sz.Width;
					break;
				default: // Center
					boundingRectangle.X = pt.X - (sz.Width + 1) / 2;
					break;
			}

			switch (lineAlignment)
			{
				case StringAlignment.Near:
					boundingRectangle.Y = pt.Y;
					break;
				case StringAlignment.Far:
					boundingRectangle.Y = pt.Y - sz.Height;
					break;
				default: // Center
					boundingRectangle.Y = pt.Y - (sz.Height + 1) / 2;
					break;
			}
		}
		#endregion  Rotated strings support

		public void PaintPolygon(Brush brush, Pen pen, Point[] points)
		{
            foreach (Point p in points)
			    MeasureRectangle(p);	
		}

		public void PaintPolygon(Brush brush, Pen pen, PointF[] points)
		{
            foreach (PointF p in points)
                MeasureRectangle(p);    
		}

        public void PaintEllipse(Brush brush, Pen pen, int x, int y, int w, int h)
        {
		    MeasureRectangle(x, y, w, h);
        }
 
        public void PaintEllipse(Brush brush, Pen pen, float x, float y, float w, float h)
        {
		    MeasureRectangle(x, y, w, h);
        }

		/// <summary>
		/// Records the whole bounding box of the ellipse the arc lies on, whatever the sweep.
		/// </summary>
		public void DrawArc(Pen pen, int x, int y, int w, int h, double startAngle, double sweepAngle)
		{
			MeasureRectangle(x, y, w, h);
		}

		public void DrawArc(Pen pen, float x, float y, float w, float h, double startAngle, double sweepAngle)
		{
			MeasureRectangle(x, y, w, h);
		}

		/// <summary>
		/// Uses the path's own bounds, which do not include the pen's width.
		/// </summary>
		public void PaintPath(Brush brush, Pen pen, GraphicsPath path)
		{
			MeasureRectangle(path.GetBounds());
		}

		/// <summary>
		/// Measures only the points pt[nStart] through pt[nStart+nCount-1], so that range must fit
		/// in pt; the curve between the points is not sampled.
		/// </summary>
		public void DrawCurve(Pen pen, Point[] pt, int nStart, int nCount, float fTension)
		{
            for (int i = 0; i < nCount; i++)
                MeasureRectangle(pt[i + nStart]);
		}
		#endregion

		#region Canvas manipulation operations (transformations, coordinates system)
		public void SetOrigin(int x, int y)
		{
			origin = new Point(x, y);
		}

		private Point origin;
		#endregion  Canvas manipulation operations (transformations, coordinates system)

		#region Painting operations

		/// <summary>
		/// Uses the image's pixel Width and Height as the drawn size.
		/// </summary>
		public void DrawImage(System.Drawing.Image image, float x, float y)
		{
			MeasureRectangle(x, y, image.Width, image.Height);
		}

		public void DrawImage(System.Drawing.Image image, System.Drawing.RectangleF r)
		{
			MeasureRectangle(r);
		}

		/// <summary>
		/// Records the source rectangle's size placed at (x,y), not the whole image's size.
		/// </summary>
		public void DrawImage(System.Drawing.Image image, float x, float y, System.Drawing.RectangleF src)
		{
			MeasureRectangle(x, y, src.Width, src.Height);
		}

		public void DrawImage(System.Drawing.Image image, RectangleF rTarget, float x, float y, float w, float h, GraphicsUnit graphicsUnit, ImageAttributes imgAttr)
		{
			MeasureRectangle(rTarget);
		}

        public void DrawImage(System.Drawing.Image image, RectangleF rTarget, float x, float y, float w, float h, GraphicsUnit graphicsUnit)
        {
            MeasureRectangle(rTarget);
        }

		/// <summary>
		/// Forwards to the overload without imageUrl; the URL plays no part in measuring.
		/// </summary>
		public void DrawImage(System.Drawing.Image image, RectangleF rTarget, float x, float y, float w, float h, GraphicsUnit graphicsUnit, ImageAttributes imgAttr, string imageUrl)
		{
		    DrawImage(image, rTarget, x, y, w,h, graphicsUnit, imgAttr);
		}

        public void DrawPolygonBorder(Pen pen, Point[] points)
        {
            foreach (var point in points)
                MeasureRectangle(point);
        }

        public void DrawImage(Image image, int x, int y)
        {
          MeasureRectangle(x, y, image.Width, image.Height);
        }

        public void DrawImage(Image image, int x, int y, Rectangle src)
        {
            MeasureRectangle(x, y, src.Width, src.Height);
        }

        public void DrawImage(Image image, Rectangle rTarget, int x, int y, int w, int h, GraphicsUnit graphicsUnit, SysaVo.WinForms.Internal.ImageAttributes imgAttr)
        {
            MeasureRectangle(rTarget);
        }

        public void RenderToolBarCommand(int commandId, ICommandContext context, Rectangle bounds)
        {
        }

	    #endregion

        /// <summary>
        /// These return fixed values; the setters have no effect on a measuring surface.
        /// </summary>
        public SmoothFlags Smooth { get { return SmoothFlags.None; } set { } }

        public object CurrentObject { get { return null; } set { } }

        public IPaintDCHost CurrentHost { get { return null; } set { } }

        public GraphicsRegion CreateRegion(System.Drawing.RectangleF r)
        {
            return new GraphicsEx.GraphicsNativeRegion(r);
        }

        public GraphicsRegion CreateRegion(System.Drawing.Drawing2D.GraphicsPath path)
        {
            return new GraphicsEx.GraphicsNativeRegion(path);
        }

        /// <summary>
        /// Native regions are applied to the measuring Graphics and null clears its clip, while any
        /// other region type is only stored. The getter returns whatever was last set, and the clip
        /// does not limit the recorded bounds.
        /// </summary>
        public GraphicsRegion Clip
        {
            get { return clipRegion; }
            set
            {
                GraphicsEx.GraphicsNativeRegion clip = value as GraphicsEx.GraphicsNativeRegion;
                if (clip != null)
                    Graphics.Clip = clip.Region;
                else if (value == null)
                    Graphics.ResetClip();
                clipRegion = value;
            }
        }

        private GraphicsRegion clipRegion;

        /// <summary>
        /// Changes only the measuring Graphics; coordinates passed to later calls are still
        /// recorded as given.
        /// </summary>
        public void TranslateTransform(float dx, float dy, MatrixOrder matrixOrder)
        {
            Graphics.TranslateTransform(dx, dy, matrixOrder);
        }

	    public Matrix Transform
	    {
            get { return Graphics.Transform; }
            set { Graphics.Transform = value; }
	    }

        /// <summary>
        /// Returns the GraphicsState boxed as object, and Restore expects exactly such a value from
        /// this Save.
        /// </summary>
        public object Save()
        {
            return Graphics.Save();
        }

        public void Restore(object state)
        {
            Graphics.Restore((GraphicsState) state);
        }

        /// <summary>
        /// The painting lifecycle, effects and item changes have nothing to do while measuring, so
        /// these members are empty or report no support.
        /// </summary>
        void IGraphicsEx.BeginPaint(IntPtr hdc, System.Drawing.Graphics g, Rectangle rect, Rectangle rectUpdate, GraphicsPaintFlags flags)
        {
        }

        void IGraphicsEx.EndPaint()
        {
        }

        IGraphicsExImage IGraphicsEx.BuildPainter(Size sz)
        {
            return null;
        }

        GraphicsCapabilities IGraphicsEx.Capabilities
        {
            get { return GraphicsCapabilities.None; }
        }

        void IGraphicsEx.ChangeItem(GraphicsItem gi, object newVal)
        {
        }

        bool IGraphicsEx.StartEffect(string name)
        {
            return false;
        }

        void IGraphicsEx.EndEffect()
        {
        }

        void IGraphicsEx.ReleaseObject()
        {
        }

        string IGraphicsEx.ExtraClass { get { return xtraClass; } set { xtraClass = value; } }
        private string xtraClass = null;
	}
}
