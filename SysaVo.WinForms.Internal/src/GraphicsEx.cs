/*
 * Wraps a System.Drawing Graphics behind the IGraphicsEx drawing interface and forwards shapes,
 * text, images, clipping and transforms to GDI+. An instance is built around an existing Graphics,
 * a bitmap or a metafile, and Dispose releases only the Graphics and image the instance was told
 * it owns. Effects and opacity masks use a stack. Starting one saves the current Graphics and
 * redirects drawing into an offscreen layer bitmap. Ending one restores the saved Graphics and
 * composites the layer onto it, either blurred, alpha-masked or discarded, so start and end calls
 * must pair in last-in, first-out order. While a discarding layer is open, most drawing methods
 * return without drawing.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace SysaVo.WinForms.Internal
{
    /// <summary>
    /// Sample implementation of the IGraphicsEx interface
    /// </summary>
    public sealed class GraphicsEx : IGraphicsExImage
	{
        /// <summary>
        /// Target of every drawing call. The effect stack swaps it to a layer's Graphics while an
        /// effect is open and back afterwards, so callers should not hold on to it across
        /// StartEffect and EndEffect.
        /// </summary>
        public Graphics Graphics { get; set; }

        /// <summary>
        /// Last value given to Smooth; only its getter reads it back.
        /// </summary>
        private SmoothFlags m_smooth;

        /// <summary>
        /// True when Smooth asked for border antialiasing without fill antialiasing. The Paint*
        /// methods then switch smoothing off around each fill and back to AntiAlias for the
        /// outline.
        /// </summary>
        private bool m_coordSmoothing;

        /// <summary>
        /// The clip object as last assigned through Clip, kept so the getter returns the caller's
        /// object rather than a GDI+ region.
        /// </summary>
        private GraphicsRegion m_gRegion;

        /// <summary>
        /// Backing image for instances made by FromImage or BuildPainter. SaveImage writes it, and
        /// it stays null for instances built directly from a Graphics.
        /// </summary>
        private Image m_image;
        /// <summary>
        /// When true, Dispose disposes Graphics; set from the constructor's owner argument.
        /// </summary>
        private bool m_ownsGraphics;
        /// <summary>
        /// When true, Dispose also disposes m_image.
        /// </summary>
        private bool m_ownsImage;

		/// <summary>
		/// Cached horizontal screen DPI, where zero means not measured yet and ScreenDpi fills it
		/// on first read. Being public and static, a value stored here is used by every instance in
		/// place of measuring.
		/// </summary>
		public static int g_screenDpi;
        /// <summary>
        /// Pixel size of the backing image, set only by FromImage(Image, bool). StartEffect sizes
        /// blur layers from it, and it stays Size.Empty for metafile or Graphics-based instances.
        /// </summary>
        private Size m_imageSize;

        /// <summary>
        /// Open effect frames, newest on top. The first PushState creates the stack, so it is null
        /// until then.
        /// </summary>
        Stack<EffectFrame> m_graphicsStack;
        /// <summary>
        /// Number of open discarding layers (EmptyLayer) pushed by StartEffect; Active is true
        /// while this is above zero.
        /// </summary>
        private int m_opacityMaskCount;

        /// <summary>
        /// Owner defaults to true, so Dispose disposes the given Graphics; use the two-argument
        /// form to keep it alive.
        /// </summary>
        public GraphicsEx(Graphics graphics) : this(graphics, true)
        {
        }

        public GraphicsEx(Graphics graphics, bool owner)
		{
			Graphics = graphics;
            m_coordSmoothing = false;

            m_ownsGraphics = owner;
 		}

        public static GraphicsEx FromImage(Image img)
        {
            // The wrapper takes ownership of img, so disposing the wrapper disposes the image too.
            return FromImage(img, true);
        }

        public static GraphicsEx FromImage(Image img, bool ownsImage)
        {
			// GDI+ refuses to create a Graphics for an image with an indexed pixel format, so such
			// images cannot be wrapped.
			Graphics g = Graphics.FromImage(img);
			// The one-argument constructor marks this Graphics as owned, which fits because it was
			// created just above.
			GraphicsEx gg = new GraphicsEx(g);
            gg.m_image = img;
            // Recorded for StartEffect, whose blur layer covers exactly the image area.
            gg.m_imageSize = img.Size;
            gg.m_ownsImage = ownsImage;

            return gg;
		}

		/// <summary>
		/// Unlike the Image overload, this leaves m_imageSize as Size.Empty.
		/// </summary>
		public static GraphicsEx FromImage(Metafile metafile, bool ownsImage)
		{
			Graphics g = Graphics.FromImage(metafile);
			GraphicsEx gg = new GraphicsEx(g);
            gg.m_image = metafile;
            gg.m_ownsImage = ownsImage;

            return gg;
		}

		public static GraphicsEx CreateForImage(Size size)
		{
			// The new bitmap is owned and disposed with the wrapper, and its pixel format is the
			// Bitmap default of 32bpp ARGB.
			return FromImage(new Bitmap(size.Width, size.Height));
		}

		/// <summary>
		/// Disposes only what the instance owns and nulls each field it disposes, so calling it
		/// again does nothing further.
		/// </summary>
		public void Dispose()
		{
			if (m_ownsGraphics)
			{
				if (Graphics != null)
				{
					Graphics.Dispose();
					Graphics = null;
				}
			}
			if (m_ownsImage)
			{
				if (m_image != null)
				{
					m_image.Dispose();
					m_image = null;
				}
			}
		}

		public static GraphicsEx CreateMeasuringGraphics()
		{
			// Supplies a Graphics for MeasureString and GetFontHeight without needing a window or
			// a screen device context.
			return FromImage(new Bitmap(1, 1));
		}

		/// <summary>
		/// The first read creates a throwaway Label and reads DpiX from its Graphics, truncated to
		/// int (96.0 gives 96, 144.0 gives 144). It caches the value in g_screenDpi, and later
		/// reads return the cache. That first read creates a control handle, so it needs a context
		/// where controls can be created.
		/// </summary>
		public static int ScreenDpi
		{
			get
			{
				if (g_screenDpi == 0)
				{
					Label l = new Label();
					Graphics g = l.CreateGraphics();
					g_screenDpi = (int)g.DpiX;
					g.Dispose();
					l.Dispose();
				}
				return g_screenDpi;
			}
		}

		/// <summary>
		/// Converts a 96-DPI logical length to screen pixels with integer math, which truncates: at
		/// 120 DPI, 7 gives 7*120/96 = 840/96 = 8, and at 144 DPI, 10 gives 15. At 96 DPI, or when
		/// the measured DPI is 0, n comes back unchanged. A large n can overflow the n*dpi product
		/// before the division.
		/// </summary>
		public static int LogicalToScreen(int n)
		{
			if (ScreenDpi == 96)
			{
				return n;
			}
			if (ScreenDpi == 0)
			{
				return n;
			}
			return n * ScreenDpi / 96;
		}

        public void PaintRectangle(System.Drawing.Brush brush, System.Drawing.Pen pen, Rectangle r)
        {
            PaintRectangle(brush, pen, r.X, r.Y, r.Width, r.Height);
        }

        public void PaintRectangle(System.Drawing.Brush brush, System.Drawing.Pen pen, RectangleF r)
        {
            PaintRectangle(brush, pen, r.X, r.Y, r.Width, r.Height);
        }

        /// <summary>
		/// Measures text for MaxWidth.
		/// </summary>
		/// <param name="s">The string to measure.</param>
		/// <param name="font">The font to use.</param>
		/// <param name="MaxWidth">The max witdh of the region the string is drawed into.</param>
		/// <param name="useCharacterRanges">Whether to use GDI+ function for character ranges measurement or standard function for measurements. Character ranges produces more correct measurements, but sometimes don't work.</param>
		/// <returns>Size of operation</returns>
		public SizeF MeasureString(string s, Font font, int maxWidth, bool useCharacterRanges)
		{
			// The character-range path measures the bounds of the whole string inside a 1000x1000
			// layout box and ignores maxWidth, so longer lines wrap at 1000 units. The result is
			// Right+1 by Bottom+1 of those bounds, so it includes the text's offset from the box
			// origin plus one unit: bounds from (2,1) to (52,15) give 53 x 16.
			if (useCharacterRanges)
			{
				// Null and empty strings return SizeF.Empty before any GDI+ call.
				if (string.IsNullOrEmpty(s))
				{
					return SizeF.Empty;
				}
                StringFormat format = new StringFormat();
                format.Trimming = StringTrimming.None;
    		    RectangleF region = new RectangleF(0, 0, 1000, 1000);
				// A single range covering every character, so regions[0] holds the bounds of the
				// whole string.
				CharacterRange[] ranges = new CharacterRange[]{new CharacterRange(0, s.Length)};
				Region[] regions = new Region[1];
				format.SetMeasurableCharacterRanges(ranges);
				regions = Graphics.MeasureCharacterRanges(s, font, region, format);
				RectangleF bounds = regions[0].GetBounds(Graphics);
				return new SizeF(bounds.Right + 1, bounds.Bottom + 1);
			}
            else if (maxWidth == 0)
            {
    			// maxWidth 0 means no width limit: the standard GDI+ measurement, which wraps only
    			// at explicit line breaks.
    			return Graphics.MeasureString(s, font);
            }
        	else
	        {
	            // Text wraps at maxWidth, so the returned height grows with the number of wrapped
	            // lines.
	            return Graphics.MeasureString(s, font, maxWidth);
	        }
		}

        public void DrawLine(System.Drawing.Pen pen, int x, int y, int x2, int y2)
		{
            // Active is true while a "BlurBitmapEffect" effect is open. The call is then dropped
            // instead of drawn into the 1x1 discarding layer, and the same guard opens most
            // drawing methods below.
            if (Active == true)
            {
                return;
            }
			Graphics.DrawLine(pen, x, y, x2, y2);
		}

        public void DrawLine(System.Drawing.Pen pen, float x, float y, float x2, float y2)
		{
            if (Active == true)
            {
                return;
            }
			Graphics.DrawLine(pen, x, y, x2, y2);
		}

        public void DrawPolyLine(System.Drawing.Pen pen, System.Drawing.Point[] points)
        {
            if (Active == true)
            {
                return;
            }
            // DrawLines connects consecutive points without closing the figure; GDI+ needs at
            // least two points.
            Graphics.DrawLines(pen, points);
        }

        public void PaintRectangle(System.Drawing.Brush brush, System.Drawing.Pen pen, int x, int y, int w, int h)
		{
            if (Active == true)
            {
                return;
            }
            // The fill comes first and the outline second, so the outline stays on top; pass null
            // for either brush or pen to skip that part.
            if (brush != null)
			{
                // With border-only smoothing, the fill is drawn without antialiasing and AntiAlias
                // is then restored for the outline. Restoring AntiAlias is correct because Smooth
                // always sets it whenever this flag is true.
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.None;
                }
				Graphics.FillRectangle(brush, x, y, w, h);
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                }
			}
			if (pen != null)
			{
				// With a one-pixel pen, DrawRectangle covers w+1 by h+1 pixels, one more in each
				// direction than FillRectangle.
				Graphics.DrawRectangle(pen, x, y, w, h);
			}
        }

        public void PaintRectangle(System.Drawing.Brush brush, System.Drawing.Pen pen, float x, float y, float w, float h)
		{
            if (Active == true)
            {
                return;
            }
            // Same fill-then-outline order and smoothing toggle as the integer overload.
            if (brush != null)
            {
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.None;
                }
                Graphics.FillRectangle(brush, x, y, w, h);
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                }
			}
			if (pen != null)
			{
 				Graphics.DrawRectangle(pen, x, y, w, h);
			}
		}

        public void PaintRectangles(System.Drawing.Brush brush, System.Drawing.Pen pen, Rectangle[] rects)
		{
            if (Active == true)
            {
                return;
            }
            // All rectangles are filled before any is outlined, so no fill covers another
            // rectangle's outline. This method has no smoothing toggle.
            if (brush != null)
            {
				Graphics.FillRectangles(brush, rects);
			}
			if (pen != null)
			{
				Graphics.DrawRectangles(pen, rects);
			}
			
		}

        public float GetFontHeight(Font font)
        {
			// Line spacing in this Graphics' page unit and resolution, so the same font can give
			// different heights on different targets.
			return font.GetHeight(Graphics);
        }

        public void DrawString(string s, Font font, System.Drawing.Brush brush, RectangleF r, StringFormat format)
		{
            if (Active == true)
            {
                return;
            }
			// A null format draws with GDI+ default layout.
			Graphics.DrawString(s, font, brush, r, format);
		}

        public void DrawString(string s, Font font, System.Drawing.Brush brush, float x, float y, StringFormat format)
        {
            if (Active == true)
            {
                return;
            }
            Graphics.DrawString(s, font, brush, x, y, format);
		}
        
        public void DrawString(string s, Font font, System.Drawing.Brush brush, int x, int y, StringFormat format)
		{
            if (Active == true)
            {
                return;
            }
            Graphics.DrawString(s, font, brush, x, y, format);
		}

        /// <summary>
        /// Draws string rotated around the specified center point
        /// <b>Note</b> Does not reset matrix
        /// </summary>
        public void DrawStringAngle(string s, Font font, System.Drawing.Brush brush, RectangleF rect, StringFormat format, float angle, PointF ptCenter)
        {
            if (Active == true)
            {
                return;
            }
            // Graphics.Transform returns a copy, so matBackup is unaffected by the translate and
            // rotate below, and restoring it undoes both.
            Matrix matBackup = Graphics.Transform;
            // Translating to the pivot and then rotating turns the text around ptCenter rather
            // than the page origin. The rectangle is shifted by -ptCenter so that, at angle 0, the
            // text lands exactly where rect was.
            Graphics.TranslateTransform(ptCenter.X, ptCenter.Y);
            Graphics.RotateTransform(angle);
            // rect is a struct copy, so this shift does not reach the caller.
            rect.Offset(-ptCenter.X, -ptCenter.Y);
            Graphics.DrawString(s, font, brush, rect, format);
            // Puts back the saved transform, so the caller's transform is unchanged when the
            // method returns.
            Graphics.Transform = matBackup;


        }

        public void DrawStringAngle(string s, Font font, System.Drawing.Brush brush, PointF p, StringFormat format, float angle)
        {
            if (Active == true)
            {
                return;
            }
            // Drawing at (0,0) after the translation places the text's anchor at p in the caller's
            // space; a positive angle turns it clockwise on a y-down surface.
            Point point = new Point(0, 0);
            Matrix orig = Graphics.Transform;
            Graphics.TranslateTransform(p.X, p.Y);
            Graphics.RotateTransform(angle);
            Graphics.DrawString(s, font, brush, point, format);
            // Restoring the saved copy undoes both the translation and the rotation.
            Graphics.Transform = orig;
        }
       
        public void PaintPolygon(System.Drawing.Brush brush, System.Drawing.Pen pen, Point[] p)
		{
            if (Active == true)
            {
                return;
            }
            // As in PaintRectangle, the fill precedes the outline and follows the border-only
            // smoothing toggle; DrawPolygon closes the figure from the last point back to the
            // first.
            if (brush != null)
			{
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.None;
                }
				Graphics.FillPolygon(brush, p);
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                }
			}
			if (pen != null)
			{
				Graphics.DrawPolygon(pen, p);
			}
        }
        
        public void PaintPolygon(System.Drawing.Brush brush, System.Drawing.Pen pen, PointF[] p)
        {
            if (Active == true)
            {
                return;
            }
            // Same scheme as the integer-point overload.
            if (brush != null)
            {
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.None;
                }
                Graphics.FillPolygon(brush, p);
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                }
            }
            if (pen != null)
            {
                Graphics.DrawPolygon(pen, p);
            }
        }
        public void PaintEllipse(System.Drawing.Brush brush, System.Drawing.Pen pen, int x, int y, int w, int h)
		{
            if (Active == true)
            {
                return;
            }
            // Same fill and outline scheme; x, y, w and h give the bounding rectangle of the
            // ellipse.
            if (brush != null)
			{
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.None;
                }
				Graphics.FillEllipse(brush, x, y, w, h);
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                }
			}
			if (pen != null)
			{
				Graphics.DrawEllipse(pen, x, y, w, h);
			}
		}

        public void PaintEllipse(System.Drawing.Brush brush, System.Drawing.Pen pen, float x, float y, float w, float h)
        {
            if (Active == true)
            {
                return;
            }
            if (brush != null)
            {
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.None;
                }
                Graphics.FillEllipse(brush, x, y, w, h);
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                }
            }
            if (pen != null)
            {
                Graphics.DrawEllipse(pen, x, y, w, h);
            }
        }

        public void DrawArc(System.Drawing.Pen pen, int x, int y, int w, int h, double dStartAngle, double dSweepAngle)
        {
            if (Active == true)
            {
                return;
            }
            // Angles are in degrees, measured clockwise from the x axis, and are narrowed from
            // double to float.
            Graphics.DrawArc(pen, x, y, w, h, (float)dStartAngle, (float)dSweepAngle);
        }

        public void DrawArc(System.Drawing.Pen pen, float x, float y, float w, float h, double startAngle,double sweepAngle)
        {
            if (Active == true)
            {
                return;
            }
            Graphics.DrawArc(pen, x, y, w, h, (float)startAngle, (float)sweepAngle);
        }

        public void PaintPie(System.Drawing.Brush brush, System.Drawing.Pen pen, System.Drawing.Rectangle r, double startAngle, double sweepAngle)
        {
            if (Active == true)
            {
                return;
            }
            // Fill and outline use the same rectangle and angles, so the outline traces the filled
            // wedge.
            if (brush != null)
			{
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.None;
                }
				Graphics.FillPie(brush, r, (float)startAngle, (float)sweepAngle);
                if (m_coordSmoothing == true)
                {
                    Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                }
			}
			if (pen != null)
			{
				Graphics.DrawPie(pen, r, (float)startAngle, (float)sweepAngle);
			}
        }

        public void PaintPath(System.Drawing.Brush brush, System.Drawing.Pen pen, GraphicsPath path)
        {
            if (Active == true)
            {
                return;
            }
            // There is no smoothing toggle here, so path fills are antialiased whenever Smooth has
            // turned antialiasing on.
            if (brush != null)
			{
				Graphics.FillPath(brush, path);
			}
			if (pen != null)
			{
				Graphics.DrawPath(pen, path);
			}
        }

        /// <summary>
        /// Describes a linear gradient by two end points and a ColorBlend, plus an optional
        /// transform and an opacity. It holds values only and paints nothing itself; readers take
        /// them through the properties.
        /// </summary>
        public sealed class FixedLinearBrush : Brush
        {
            PointF p1;
            PointF p2;
            ColorBlend colorblend;
            Matrix transform;
            float opacity;

            public FixedLinearBrush(PointF p1, PointF p2, ColorBlend blend)
            {
                this.p1 = p1;
                this.p2 = p2;
                this.colorblend = blend;
                // Opacity starts fully opaque at 1.0, and Transform starts null.
                this.opacity = 1.0f;
            }

            public PointF Point1
            {
                get { return p1; }
            }

            public PointF Point2
            {
                get { return p2; }
            }

            public ColorBlend ColorBlend
            {
                get { return colorblend; }
            }

            public Matrix Transform
            {
                get { return transform; }
                set { transform = value; }
            }

            public float Opacity
            {
                get { return opacity; }
                set { opacity = value; }
            }

            /// <summary>
            /// The clone is shallow: it shares the same ColorBlend and Matrix objects, so changing
            /// the matrix through one brush changes it for the other.
            /// </summary>
            public override object Clone()
            {
                FixedLinearBrush cloned = new FixedLinearBrush(p1, p2, colorblend);
                cloned.Transform = transform;
                cloned.Opacity = opacity;
                return cloned;
            }
        }

        public void DrawCurve(System.Drawing.Pen pen, System.Drawing.Point[] pt, int nStart, int nCount, float fTension)
        {
            if (Active == true)
            {
                return;
            }
            // Draws a cardinal spline over nCount segments starting at pt[nStart]. A tension of 0
            // gives straight segments, and larger values bend the curve more.
            Graphics.DrawCurve(pen, pt, nStart, nCount, fTension);
        }

        public void SetOrigin(int x, int y)
        {
            if (Active == true)
            {
                return;
            }
            // Adds to the current transform instead of replacing it, so calls accumulate:
            // SetOrigin(10, 0) twice shifts drawing by 20. Use ResetTransform or Save/Restore to
            // undo it.
            Graphics.TranslateTransform(x, y);
        }

        public void DrawImage(System.Drawing.Image image, float x, float y)
        {
            if (Active == true)
            {
                return;
            }
            Graphics.DrawImage(image, x, y);
        }

        public void DrawImage(System.Drawing.Image image, RectangleF r)
        {
            // Scales the whole source image, given in pixels, into r, so the image stretches to
            // r's size.
            Graphics.DrawImage(image, r, new RectangleF(0, 0, image.Width, image.Height), GraphicsUnit.Pixel);
        }

        public void DrawImage(System.Drawing.Image image, float x, float y, RectangleF src)
        {
            if (Active == true)
            {
                return;
            }
            // Draws only the src part of the image, in pixels, with its top-left corner at (x, y).
            Graphics.DrawImage(image, x, y, src, GraphicsUnit.Pixel);
        }

        public void DrawImage(System.Drawing.Image image, RectangleF rTarget, float x, float y, float w, float h, GraphicsUnit graphicsUnit, ImageAttributes imgAttr)
        {
            if (Active == true)
            {
                return;
            }
			// The target is truncated to integers field by field, so (10.7, 5.2, 99.9, 20.5)
			// becomes (10, 5, 99, 20); a null imgAttr passes no attributes.
			Graphics.DrawImage(image, new Rectangle((int)rTarget.X, (int)rTarget.Y, (int)rTarget.Width, (int)rTarget.Height), x, y, w, h, graphicsUnit, imgAttr == null ? null : imgAttr.Attributes);
		}

		public void DrawImage(System.Drawing.Image image, RectangleF rTarget, float x, float y, float w, float h, GraphicsUnit graphicsUnit)
		{
            if (Active == true)
            {
                return;
            }
			// Unlike the ImageAttributes overload, this keeps rTarget in float precision.
			Graphics.DrawImage(image, rTarget, new RectangleF(x, y, w, h), graphicsUnit);
		}

		public void DrawImage(System.Drawing.Image image, RectangleF rTarget, float x, float y, float w, float h, GraphicsUnit graphicsUnit, ImageAttributes imgAttr, string imageUrl)
		{
			// imageUrl is not used, and drawing matches the overload without it.
			DrawImage(image, rTarget, x, y, w, h, graphicsUnit, imgAttr);
        }

		public void DrawStringAngle(string s, Font font, System.Drawing.Brush brush, RectangleF rect, StringFormat format, float angle)
		{
			if (Active == true)
			{
				return;
			}
			// Picks the rotation pivot at the point the text is anchored to, so the text turns
			// around its own alignment anchor. format must not be null, because its alignments are
			// read here.
			float x = rect.X, y = rect.Y;
			StringAlignment align = format.Alignment, lineAlign = format.LineAlignment;

			if (align == StringAlignment.Center)
			{
				// For centre alignment the pivot is the midpoint with a +1 bias: X 10 and Width
				// 100 give 10 + 101/2 = 60.5.
				x = rect.X + (rect.Width + 1) / 2;
			}
            else if (align != StringAlignment.Near || (format.FormatFlags & StringFormatFlags.DirectionRightToLeft) != 0)
			{
				// Far alignment, and Near alignment under right-to-left layout, both pivot at the
				// right edge, where GDI+ anchors such text.
				x = rect.Right;
			}
			else
			{
				x = rect.X;
			}

			// The vertical pivot follows the same rules without the right-to-left case: Center
			// gives Y + (Height+1)/2, Far gives Bottom and Near gives Y.
			if (lineAlign == StringAlignment.Center)
			{
				y = rect.Y + (rect.Height + 1) / 2;
			}
			else if (lineAlign != StringAlignment.Near)
			{
				y = rect.Bottom;
			}
			else
			{
				y = rect.Y;
			}

			DrawStringAngle(s, font, brush, rect, format, angle, new PointF(x, y));
        }

        public void DrawPolygonBorder(System.Drawing.Pen pen, System.Drawing.Point[] p)
        {
            if (Active == true)
            {
                return;
            }
            // Draws each edge as its own line, then closes from last to first; for three points
            // that is 0→1, 1→2 and 2→0. Because the lines are separate, corners get no line joins.
            // An empty array fails at p[n - 1], and a single point yields one zero-length line.
            int n = p.Length;
            for (int i = 1; i < n; i++)
            {
                Graphics.DrawLine(pen, p[i - 1].X, p[i - 1].Y, p[i].X, p[i].Y);
            }
            Graphics.DrawLine(pen, p[n - 1].X, p[n - 1].Y, p[0].X, p[0].Y);
        }
		public void DrawImage(Image image, int x, int y)
		{
            if (Active == true)
            {
                return;
            }
            Graphics.DrawImage(image, x, y);
		}

		public void DrawImage(Image image, int x, int y, Rectangle src)
        {
            if (Active == true)
            {
                return;
            }
            Graphics.DrawImage(image, x, y, src, GraphicsUnit.Pixel);
		}

        public void DrawImage(Image image, Rectangle rTarget, int x, int y, int w, int h, GraphicsUnit graphicsUnit, ImageAttributes imgAttr)
        {
            if (Active == true)
            {
                return;
            }
            // A null imgAttr passes no attributes to GDI+.
            Graphics.DrawImage(image, new Rectangle(rTarget.Left, rTarget.Top, rTarget.Width, rTarget.Height), x, y, w, h, graphicsUnit, imgAttr == null ? null : imgAttr.Attributes);
        }


        /// <summary>
        /// The body is empty, so toolbar commands are not drawn by this painter.
        /// </summary>
        public void RenderToolBarCommand(int commandId, ICommandContext context, Rectangle bounds)
        {
        }
        public SmoothFlags Smooth
        {
            get
            {
                return m_smooth;
            }
            set
            {
                m_smooth = value;
                // Cleared first; only the border-without-fill case below sets it again.
                m_coordSmoothing = false;

                // Any fill or border flag takes this branch. Border turns on AntiAlias, and Border
                // without Fill also sets m_coordSmoothing so fills are drawn without antialiasing.
                // With Fill alone, SmoothingMode is not touched and the previous mode stays. For
                // example, Border|Fill antialiases everything, while Border alone antialiases
                // outlines but not rectangle, polygon, ellipse or pie fills.
                if ((m_smooth & (SmoothFlags.Fill | SmoothFlags.Border)) != 0)
                {
                    if ((m_smooth & SmoothFlags.Border) != 0)
                    {
                        Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                        if ((m_smooth & SmoothFlags.Fill) == 0)
                        {
                            m_coordSmoothing = true;
                        }
                    }
                }
                else
                {
                    // With no fill or border flag, SmoothDefault selects the GDI+ Default mode;
                    // otherwise antialiasing is off.
                    Graphics.SmoothingMode = ((m_smooth & SmoothFlags.SmoothDefault) != 0) ? SmoothingMode.Default : SmoothingMode.None;
                }

                TextRenderingHint tr;

                // Text flags are checked in priority order: TextSystem, then Text, then
                // TextAntiAlias. With none of them set, text is drawn grid-fitted without
                // antialiasing.
                if ((m_smooth & SmoothFlags.TextSystem) != 0)
                {
                    tr = TextRenderingHint.SystemDefault;
                }
                else if ((m_smooth & SmoothFlags.Text) != 0)
                {
                    tr = TextRenderingHint.ClearTypeGridFit;
                }
                else if ((m_smooth & SmoothFlags.TextAntiAlias) != 0)
                {
                    tr = TextRenderingHint.AntiAlias;
                }
                else
                {
                    tr = TextRenderingHint.SingleBitPerPixelGridFit;
                }

                Graphics.TextRenderingHint = tr;
            }
        }

        /// <summary>
        /// Always returns null, and assignments are discarded.
        /// </summary>
        public object CurrentObject
        {
            get
            {
                return null;
            }
            set
            {
            }
        }

        /// <summary>
        /// Always returns null, and assignments are discarded.
        /// </summary>
        public IPaintDCHost CurrentHost
        {
            get
            {
                return null;
            }
            set
            {
            }
        }

        /// <summary>
        /// Wraps a GDI+ Region so it can pass through the GraphicsRegion abstraction and be applied
        /// by Clip. The Region-taking constructor takes ownership: Dispose disposes the region it
        /// was given.
        /// </summary>
        public class GraphicsNativeRegion : GraphicsRegion
        {
            private Region m_region;

            public GraphicsNativeRegion(RectangleF r)
            {
                m_region = new Region(r);
            }

            public GraphicsNativeRegion(GraphicsPath path)
            {
                m_region = new Region(path);
            }

            public GraphicsNativeRegion(Region region)
            {
                m_region = region;
            }

            public override void Dispose()
            {
                m_region.Dispose();
            }

            public Region Region
            {
                get
                {
                    return m_region;
                }
            }
        }

        /// <summary>
        /// GraphicsEx never disposes the regions it creates or stores through Clip, so the caller
        /// disposes them.
        /// </summary>
        public GraphicsRegion CreateRegion(RectangleF r)
        {
            return new GraphicsNativeRegion(r);
        }

        public GraphicsRegion CreateRegion(GraphicsPath path)
        {
            return new GraphicsNativeRegion(path);
        }

        public GraphicsRegion Clip
        {
            set
            {
                // Null resets the clip to unbounded, and a GraphicsNativeRegion has its Region
                // applied. Any other GraphicsRegion leaves the GDI+ clip as it was, but is still
                // stored and returned by the getter.
                GraphicsNativeRegion gReg = value as GraphicsNativeRegion;
                if (value == null)
                {
                    Graphics.ResetClip();
                }
                else if (gReg != null)
                {
                    Graphics.Clip = gReg.Region;
                }

                m_gRegion = value;
            }
            get
            {
                return m_gRegion;
            }
        }

        /// <summary>
        /// MatrixOrder decides whether the matrix applies before the existing transform (Prepend)
        /// or after it (Append).
        /// </summary>
        public void MultiplyTransform(Matrix matrix, MatrixOrder matrixOrder)
        {
            Graphics.MultiplyTransform(matrix, matrixOrder);
        }

        public void RotateTransform(float angle, MatrixOrder matrixOrder)
        {
            Graphics.RotateTransform(angle, matrixOrder);
        }

        public void ScaleTransform(float sx, float sy, MatrixOrder matrixOrder)
        {
            Graphics.ScaleTransform(sx, sy, matrixOrder);
        }

        public void TranslateTransform(float dx, float dy, MatrixOrder matrixOrder)
        {
            Graphics.TranslateTransform(dx, dy, matrixOrder);
        }

        public void ResetTransform()
        {
            Graphics.ResetTransform();
        }

        public Matrix Transform
        {
            get
            {
                // GDI+ returns a copy here, so changing the returned matrix has no effect until it
                // is assigned back.
                return Graphics.Transform;
            }
            set
            {
                Graphics.Transform = value;
            }
        }

        public object Save()
        {
            // The token captures the current Graphics' transform, clip and rendering settings.
            // Restoring an outer token also discards any states saved after it. The token is only
            // valid on the Graphics active when Save ran, and Restore accepts nothing but this
            // token, because it casts to GraphicsState.
            return Graphics.Save();
        }

        public void Restore(object state)
        {
            Graphics.Restore((GraphicsState)state);
        }

        /// <summary>
        /// BeginPaint and EndPaint are empty; drawing goes to the Graphics this instance already
        /// holds, not the one passed here.
        /// </summary>
        void IGraphicsEx.BeginPaint(IntPtr hdc, Graphics graphics, Rectangle bounds, Rectangle clip, GraphicsPaintFlags flags)
        {
        }

        void IGraphicsEx.EndPaint()
        {
        }

        IGraphicsExImage IGraphicsEx.BuildPainter(Size size)
        {
            // The painter owns its bitmap and records its size, so disposing it frees the bitmap
            // and blur effects get a full-size layer.
            Bitmap bmp = new Bitmap(size.Width, size.Height);
            return GraphicsEx.FromImage(bmp, true);
        }

        GraphicsCapabilities IGraphicsEx.Capabilities
        {
            // Reports no optional capabilities.
            get { return GraphicsCapabilities.None; }
        }

        void IGraphicsEx.ChangeItem(GraphicsItem item, object value)
        {
            // Only OpacityMask is handled; other items are ignored. A non-null OpacityMaskInfo
            // opens a mask layer and null closes the newest layer, so the two calls must pair. Any
            // other value type fails the cast.
            switch (item)
            {
                case GraphicsItem.OpacityMask:
                    this.OpacityMask((GraphicsEx.OpacityMaskInfo)value);
                    break;
            }
        }

        /// <summary>
        /// True while at least one discarding layer from "BlurBitmapEffect" is open; each nested
        /// one adds one to the count.
        /// </summary>
        private bool Active
        {
            get
            {
                return m_opacityMaskCount > 0;
            }
        }

        private void PushState(EffectLayer layer)
        {
            // The frame keeps the Graphics being replaced, so PopState can restore it and
            // composite onto it.
            EffectFrame frame = new EffectFrame(Graphics, layer);
            if (m_graphicsStack == null)
            {
                m_graphicsStack = new Stack<EffectFrame>();
            }
            m_graphicsStack.Push(frame);

            // From here every drawing call lands in the layer bitmap instead of the previous
            // target, until the matching PopState.
            Graphics = layer.GetGraphics();
        }

        private void PopState()
        {
            // Needs a matching earlier PushState: the stack is null before the first push, and
            // Stack.Pop throws when it is empty.
            EffectFrame state = m_graphicsStack.Pop();
            if (state.GetLayer() is EmptyLayer)
            {
                // Keeps Active in step with the increments StartEffect makes.
                m_opacityMaskCount--;
            }
            // Graphics is restored before compositing, and the layer is released only after
            // Composite has read its bitmap.
            Graphics = state.GetGraphics();
            state.GetLayer().Composite(state.GetGraphics());
            state.ReleaseLayer();
        }

        private void OpacityMask(GraphicsEx.OpacityMaskInfo info)
        {
            if (info != null)
            {
                PushState(new OpacityMaskLayer(info));
            }
            else
            {
                PopState();
            }
        }

        bool IGraphicsEx.StartEffect(string effectName)
        {
            switch (effectName)
            {
                // Pushes a 1x1 layer that composites nothing and raises m_opacityMaskCount. Until
                // EndEffect, drawing calls are skipped and nothing reaches the target.
                case "BlurBitmapEffect":
                    PushState(new EmptyLayer());
                    m_opacityMaskCount++;
                    break;
                default:
                    {
                        // Every other effect name collects drawing in a layer the size of the
                        // backing image at the origin, which EndEffect blurs onto the previous
                        // Graphics. With an empty m_imageSize the requested bitmap is 0 by 0
                        // pixels, which Bitmap does not accept.
                        BlurLayer blur = new BlurLayer(new System.Drawing.Rectangle(System.Drawing.Point.Empty, m_imageSize));
                        PushState(blur);
                    }
                    break;
            }
            // Reports success whatever the effect name.
            return true;
        }

        void IGraphicsEx.EndEffect()
        {
            // Closes the newest open layer, whether it came from StartEffect or from an opacity
            // mask.
            PopState();
        }

        void IGraphicsEx.ReleaseObject()
        {
        }

        /// <summary>
        /// Stored for ExtraClass and only read back through it.
        /// </summary>
        private string m_extra;
        string IGraphicsEx.ExtraClass
        {
            get
            {
                return m_extra;
            }
            set
            {
                m_extra = value;
            }
        }

        void IGraphicsExImage.SaveImage(System.IO.Stream stream, System.Drawing.Imaging.ImageFormat format)
        {
            // Needs a backing image: m_image is null for instances built from a Graphics, and
            // after Dispose of an owned image.
            m_image.Save(stream, format);
        }

        void IGraphicsExImage.SaveImage(System.IO.Stream stream, System.Drawing.Imaging.ImageCodecInfo codec, System.Drawing.Imaging.EncoderParameters parameters)
        {
            m_image.Save(stream, codec, parameters);
        }
        
        /// <summary>
        /// One stack entry: the Graphics that was active before the layer, and the layer now
        /// receiving the drawing.
        /// </summary>
        private class EffectFrame
        {
            private System.Drawing.Graphics m_painter;
            private EffectLayer m_layer;

            public EffectFrame(System.Drawing.Graphics painter, EffectLayer layer)
            {
                m_painter = painter;
                m_layer = layer;
            }

            public System.Drawing.Graphics GetGraphics()
            {
                return m_painter;
            }

            public EffectLayer GetLayer()
            {
                return m_layer;
            }

            public void ReleaseLayer()
            {
                m_layer.Release();
            }
        }

        /// <summary>
        /// An offscreen bitmap plus a Graphics on it, which stands in for the real target while an
        /// effect is open; each subclass decides how Composite transfers the bitmap back.
        /// </summary>
        private abstract class EffectLayer
        {
            protected System.Drawing.Bitmap bitmap;
            protected System.Drawing.Graphics layerGraphics;
            public abstract void Composite(System.Drawing.Graphics target);

            protected EffectLayer(System.Drawing.Rectangle bounds)
            {
                // The default Bitmap format is 32bpp ARGB and starts fully transparent, which lets
                // OpacityMaskLayer find untouched pixels by their zero alpha.
                bitmap = new System.Drawing.Bitmap(bounds.Width, bounds.Height);
                layerGraphics = System.Drawing.Graphics.FromImage(bitmap);
                if (!bounds.Location.IsEmpty)
                {
                    // Shifts drawing so the top-left of bounds lands at pixel (0,0): for bounds
                    // (50,20,100,80), point (50,20) maps to (0,0) and (149,99) to (99,79). A
                    // Graphics made from an image starts with an identity transform and no clip,
                    // so the previous target's transform and clip do not carry over.
                    layerGraphics.TranslateTransform(-bounds.X, -bounds.Y);
                }
            }

            public System.Drawing.Graphics GetGraphics()
            {
                return layerGraphics;
            }

            public System.Drawing.Bitmap GetBitmap()
            {
                return bitmap;
            }

            /// <summary>
            /// Composite must run before this, since this disposes the bitmap Composite reads.
            /// </summary>
            public virtual void Release()
            {
                layerGraphics.Dispose();
                bitmap.Dispose();
            }
        }

        /// <summary>
        /// Blurs by shrinking the layer to a third of its size and stretching it back to full size.
        /// </summary>
        private class BlurLayer : EffectLayer
        {
            public BlurLayer(System.Drawing.Rectangle bounds)
                : base(bounds)
            {
            }

            public override void Composite(System.Drawing.Graphics target)
            {
                System.Drawing.Size sz = bitmap.Size;
                // Uses integer division: 300x150 and 301x151 both shrink to 100x50. A side under 3
                // pixels gives zero, which Bitmap rejects.
                System.Drawing.Bitmap small = new System.Drawing.Bitmap(sz.Width / 3, bitmap.Size.Height / 3);
                System.Drawing.Graphics smallGraphics = System.Drawing.Graphics.FromImage(small);
                // Bilinear averaging during the shrink discards detail, and that lost detail is
                // what appears as blur after the upscale.
                smallGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear;
                smallGraphics.DrawImage(bitmap, new RectangleF(0, 0, small.Width, small.Height));
                smallGraphics.Dispose();

                // Saving and restoring the target's interpolation mode keeps the bicubic upscale
                // from affecting later image drawing.
                System.Drawing.Drawing2D.InterpolationMode mode = target.InterpolationMode;
                target.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                // Drawn at (0,0) at the layer's full size, matching blur layers, whose bounds
                // StartEffect always places at the origin.
                target.DrawImage(small, new RectangleF(0, 0, bitmap.Size.Width, bitmap.Size.Height));
                target.InterpolationMode = mode;
                small.Dispose();
            }
        }

        /// <summary>
        /// Collects drawing in a layer covering info.Bounds. On Composite, every drawn pixel takes
        /// the alpha of the brush painted into a mask bitmap of the same size.
        /// </summary>
        private class OpacityMaskLayer : EffectLayer
        {
            private System.Drawing.Bitmap m_mask;
            private System.Drawing.Point m_loc;

            public OpacityMaskLayer(OpacityMaskInfo info)
                : base(info.Bounds)
            {
                System.Drawing.Rectangle a_0b = info.Bounds;
                m_loc = a_0b.Location;
                // Same size and default format as the layer bitmap, so both share a stride and
                // byte layout, which Composite's shared offsets rely on.
                m_mask = new System.Drawing.Bitmap(a_0b.Width, a_0b.Height);
                System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(m_mask);
                // Uses the same translation as the base layer, so filling Bounds with the brush
                // covers the whole mask and aligns with page coordinates.
                g.TranslateTransform(-a_0b.X, -a_0b.Y);
                g.FillRectangle(info.Brush, new System.Drawing.Rectangle(m_loc, info.Bounds.Size));
                g.Dispose();
            }

            public override void Composite(System.Drawing.Graphics target)
            {
                System.Drawing.Rectangle r = new System.Drawing.Rectangle(0, 0, bitmap.Width, bitmap.Height);
                // Both bitmaps are locked over the same rectangle so the loop can index both with
                // one offset.
                System.Drawing.Imaging.BitmapData data = bitmap.LockBits(r, System.Drawing.Imaging.ImageLockMode.ReadWrite, bitmap.PixelFormat);
                System.Drawing.Imaging.BitmapData cdata = m_mask.LockBits(r, System.Drawing.Imaging.ImageLockMode.ReadOnly, m_mask.PixelFormat);
                int alphaoffset = data.Stride + 3;
                byte alpha = System.Runtime.InteropServices.Marshal.ReadByte(cdata.Scan0, alphaoffset);

                for (int y = 0; y < data.Height; y++)
                {
                    for (int x = 0; x < data.Width; x++)
                    {
                        // Byte 3 of each 4-byte 32bpp ARGB pixel in memory (B, G, R, A) is alpha:
                        // for x 2, y 1 and stride 400, the offset is 400 + 8 + 3 = 411.
                        int offset = data.Stride * y + 4 * x + 3;
                        alpha = System.Runtime.InteropServices.Marshal.ReadByte(data.Scan0, offset);
                        // Pixels with zero alpha, which nothing was drawn on, stay transparent.
                        // Each drawn pixel's alpha is replaced by the mask's alpha rather than
                        // multiplied by it.
                        if (alpha != 0)
                        {
                            byte grayvalue = System.Runtime.InteropServices.Marshal.ReadByte(cdata.Scan0, offset);
                            System.Runtime.InteropServices.Marshal.WriteByte(data.Scan0, offset, grayvalue);
                        }
                    }
                }

                // Both bitmaps are unlocked before DrawImage reads the layer.
                bitmap.UnlockBits(data);
                m_mask.UnlockBits(cdata);
                // m_loc undoes the constructor's translation and puts the layer back at Bounds on
                // the target.
                target.DrawImage(bitmap, m_loc);
            }

            public override void Release()
            {
                // Frees the mask as well as the base layer's bitmap and Graphics.
                base.Release();
                m_mask.Dispose();
            }
        }

        /// <summary>
        /// A 1x1 layer whose Composite draws nothing. It works with m_opacityMaskCount, which makes
        /// drawing calls skip rather than collect into this layer.
        /// </summary>
        private class EmptyLayer : EffectLayer
        {
            public EmptyLayer()
                : base(new System.Drawing.Rectangle(0, 0, 1, 1))
            {
            }

            public override void Composite(System.Drawing.Graphics target)
            {
            }
        }

        /// <summary>
        /// Input for ChangeItem with OpacityMask: Bounds is the masked area in page coordinates,
        /// and Brush, painted over it, gives the alpha of each pixel. Bounds needs a positive width
        /// and height, because both layer bitmaps take its size.
        /// </summary>
        public class OpacityMaskInfo
        {
            public Rectangle Bounds;
            public Brush Brush;
        }
    }
}
