/*
 * Shape is the abstract base for vector shapes whose properties come from XAML-style attributes.
 * ParseValue fills its fields from strings and SetValue from typed objects, and each accepts a
 * short and a long name per property. Draw and GetPath wrap a subclass's Paint or GetPath: they
 * apply the offset from the parent, the bitmap effect, the render transform and the clip, then
 * undo them in reverse order. Brushes and pens are resolved on each draw, from a VectorBrush when
 * one is set or else from a fixed System.Drawing object. DisposeBrush, DisposePen and Dispose
 * release what the shape owns.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.Drawing.Drawing2D;

namespace SysaVo.WinForms.Internal.Vector
{
	public abstract class Shape : XamlObject
	{
		/// <summary>
		/// The Visible bit is always added to the caller's flags. Size defaults to 100% of the
		/// target in both directions, and the render transform origin defaults to the centre (0.5,
		/// 0.5).
		/// </summary>
		protected Shape(Flags flags)
		{
			m_alpha = 1.0f;
			m_flags = flags | Flags.Visible;
			m_location = new Position();
			m_size = new SizeConstraint();
			m_size.width.Value = 100;
			m_size.width.UnitType = UnitType.Percentage;
			m_size.height.Value = 100;
			m_size.height.UnitType = UnitType.Percentage;
			m_margins = RectangleF.Empty;
			m_strokeThickness = 0.0f;
			m_dashStyle = DashStyle.Solid;
			m_renderTransformOrigin = new PointF(0.5f,0.5f);
		}

		#region XamlObject
		/// <summary>
		/// Returns false for names it does not handle, so the caller can route them elsewhere.
		/// Enum.Parse throws when the text is not a member name.
		/// </summary>
		public override bool ParseValue(string name, string value)
		{
			switch (name)
			{
				case "A":
				case "Opacity":
					m_alpha = VectorUtils.ParseFloat(value);
					break;
				case "W":
				case "Width":
					m_size.width = Unit.Parse(value);
					break;
				case "MaxWidth":
					m_size.maxWidth = VectorUtils.ParseFloat(value);
					break;
				case "MinWidth":
					m_size.minWidth = VectorUtils.ParseFloat(value);
					break;
				case "VA":
				case "VerticalAlignment":
					m_verticalAlignment = (VerticalAlignment) Enum.Parse(typeof(VerticalAlignment), value);
					break;
				case "H":
				case "Height":
					m_size.height = Unit.Parse(value);
					break;
				case "MaxHeight":
					m_size.maxHeight = VectorUtils.ParseFloat(value);
					break;
				case "MinHeight":
					m_size.minHeight = VectorUtils.ParseFloat(value);
					break;
				case "M":
				case "Margin":
					m_margins = VectorUtils.ParseRectangleF(value);
					break;
				case "rTO":
				case "RenderTransformOrigin":
					m_renderTransformOrigin = VectorUtils.ParsePointF(value);
					break;
				case "F":
				case "Fill":
					// The previous VectorBrush is disposed and m_brush is cleared, so the newly
					// parsed colour is the only fill Draw will see.
					DisposeBrush(true);
					m_drawBrush = new SolidColorBrush(VectorUtils.ParseColor(value));
					break;
				case "S":
				case "Stroke":
					DisposePen(true);
					m_drawPen = new SolidColorBrush(VectorUtils.ParseColor(value));
					break;
				case "ST":
				case "StrokeThickness":
					m_strokeThickness = VectorUtils.ParseFloat(value);
					break;
				case "StrokeMiterLimit":
					// Stroke attributes are created lazily, on the first stroke attribute that is
					// parsed.
					if (m_strokeAttr == null) m_strokeAttr = new StrokeAttributes();
					m_strokeAttr.MiterLimit = VectorUtils.ParseFloat(value);
					break;
				case "N":
				case "x:Name":
					m_name = value;
					break;
				case "HA":
				case "HorizontalAlignment":
					m_horizontalAlignment = (HorizontalAlignment) Enum.Parse(typeof(HorizontalAlignment), value);
					break;
				case "DS":
				case "DashStyle":
					m_dashStyle = (DashStyle) Enum.Parse(typeof(DashStyle), value);
					break;
				case "SSC":
				case "StrokeStartLineCap":
					if (m_strokeAttr == null) m_strokeAttr = new StrokeAttributes();
					m_strokeAttr.StartLineCap = (PenLineCap) Enum.Parse(typeof(PenLineCap), value);
					break;
				case "SEC":
				case "StrokeEndLineCap":
					if (m_strokeAttr == null) m_strokeAttr = new StrokeAttributes();
					m_strokeAttr.EndLineCap = (PenLineCap) Enum.Parse(typeof(PenLineCap), value);
					break;
				case "SJ":
				case "StrokeLineJoin":
					if (m_strokeAttr == null) m_strokeAttr = new StrokeAttributes();
					m_strokeAttr.LineJoin = (PenLineJoin) Enum.Parse(typeof(PenLineJoin), value);
					break;
				default:
					return false;
			}
			return true;
		}
		/// <summary>
		/// This is the typed counterpart of ParseValue. The unboxing casts (for example (float) for
		/// Opacity) throw when the boxed value has a different type, such as a double.
		/// </summary>
		public override bool SetValue(string name, object value)
		{
			switch (name)
			{
				case "A":
				case "Opacity":
					m_alpha = (float) value; break;
				case "W":
				case "Width":
					if (value is Unit)
						m_size.width = (Unit) value;
					else
					{
						// A value that is not a Unit becomes a pixel size; for example, an int 40
						// gives 40 px.
						m_size.width.Value = Convert.ToSingle(value);
						m_size.width.UnitType = UnitType.Pixel;
					}
					break;
				case "VA":
				case "VerticalAlignment":
					m_verticalAlignment = (VerticalAlignment) value; break;
				case "H":
				case "Height":
					if (value is Unit)
						m_size.height = (Unit) value;
					else
					{
						m_size.height.Value = Convert.ToSingle(value);
						m_size.height.UnitType = UnitType.Pixel;
					}
					break;
				case "M":
				case "Margin":
					// Accepts a RectangleF, or any object whose ToString text ParseRectangleF
					// understands.
					if (value is RectangleF)
						m_margins = (RectangleF) value;
					else
						m_margins = VectorUtils.ParseRectangleF(value.ToString());
					break;
				case "rTO":
				case "RenderTransformOrigin":
					m_renderTransformOrigin = (PointF) value; break;
				case "F":
				case "Fill":
				{
					DisposeBrush(true);
					// A ready System.Drawing.Brush is used as is. Anything else must be a
					// VectorBrush, which is resolved on each Draw.
					System.Drawing.Brush brush = value as System.Drawing.Brush;
					if (brush != null)
						m_brush = brush;
					else
						m_drawBrush = (VectorBrush) value;
					break;
				}
				case "S":
				case "Stroke":
				{
					DisposePen(true);
					System.Drawing.Pen pen = value as System.Drawing.Pen;
					if (pen != null)
					{
						m_pen = pen;
						// An outside pen is not owned, so DisposePen will not dispose it.
						m_flags &= ~Flags.OwnPen;
					}
					else
						m_drawPen = (VectorBrush) value;
					break;
				}
				case "ST":
				case "StrokeThickness":
					m_strokeThickness = (float) value; break;
				case "HA":
				case "HorizontalAlignment":
					m_horizontalAlignment = (HorizontalAlignment) value; break;
				case "DS":
				case "DashStyle":
					m_dashStyle = (DashStyle) value; break;
				case "c":
				case "Clip":
					m_clip = (GraphicsPath) value;
					break;
				case "OM":
				case "OpacityMask":
					m_opacityMask = (VectorBrush) value;
					break;
				case "rT":
				case "RenderTransform":
					m_matrixOperations = (Transform) value;
					break;
				case "BE":
				case "BitmapEffect":
					m_effect = (BitmapEffect) value;
					break;
				case "V":
				case "Visible":
					Visible = (bool) value;
					break;
				default:
					return false;
			}

			return true;
		}
		#endregion

		#region Flags
		/// <summary>
		/// NeedsTransform enables translating by the target's offset from the parent. OwnPen marks
		/// m_pen as created by this shape. PaintAlways calls Paint even with no brush or pen.
		/// </summary>
		[Flags]
		public enum Flags
		{
			None = 0,
			NeedsTransform = 0x02,
			OwnPen = 0x10,
			Visible = 0x20,
			PaintAlways = 0x40,
			Open = 0x80,
		}
		#endregion

		public System.Drawing.Brush Fill
		{
			get { return m_brush; }
		}

		public HorizontalAlignment HorizontalAlignment
		{
			get { return m_horizontalAlignment; }
		}

		public VerticalAlignment VerticalAlignment
		{
			get { return m_verticalAlignment; }
		}

		public Unit Width
		{
			get { return m_size.width; }
		}

		public Unit Height
		{
			get { return m_size.height; }
		}

		public RectangleF Margin
		{
			get { return m_margins; }
		}

		/// <summary>
		/// Returns false for hidden shapes, so callers skip the effect, clip and paint. Each true
		/// result must be followed by PostPaint to end the effect that was started from the
		/// effect's runtime type name.
		/// </summary>
		protected bool PrePaint(IGraphicsEx gx)
		{
			if (!Visible)
				return false;
			if (m_effect != null)
				gx.StartEffect(m_effect.GetType().Name);
			return true;
		}

		protected void PostPaint(IGraphicsEx gx)
		{
			if (m_effect != null)
				gx.EndEffect();
		}

		/// <summary>
		/// Records the arranged rectangle for BoundsArrange. With no graphics, it goes straight to
		/// the subclass overload without any transform or clip.
		/// </summary>
		public virtual GraphicsPath GetPath(IGraphicsEx gx, ref RectangleF parentTarget, ref RectangleF target)
		{
			m_arrange = target;
			GraphicsPath pathRev = null;
			if (gx == null)
				return GetPath(null, ref target);

			Matrix savedMatrix = null;
			bool savedTransform = false;
			GraphicsRegion regionRev = null;
			if ((m_flags & Flags.NeedsTransform) != 0)
			{
				// Transform matrix
				if (parentTarget.Left != target.Left || parentTarget.Top != target.Top)
				{
					savedMatrix = gx.Transform;
					savedTransform = true;
					gx.TranslateTransform(target.Left - parentTarget.Left, target.Top - parentTarget.Top, MatrixOrder.Append);
				}
			}
			if (PrePaint(gx))
			{
				// Transform arrange rectangle
				Matrix savedMatrix2 = null;
				Transform transform = m_matrixOperations;
				// Subtracting 0.5 makes the default centre origin pass (0,0), so the offset is
				// measured from the centre of the target.
				Matrix t = Transform.GetMatrix(transform, target, new PointF(m_renderTransformOrigin.X - 0.5f, m_renderTransformOrigin.Y - 0.5f));
				if (t != null)
				{
					savedMatrix2 = gx.Transform;
					// Appending the current matrix applies the shape's own transform first and the
					// existing one after it.
					t.Multiply(savedMatrix2, MatrixOrder.Append);
					gx.Transform = t;
				}
				if (m_clip != null)
				{
					GraphicsPath clip = m_clip;
					if (t != null)
					{
						// The clip is transformed on a clone so that m_clip stays in shape
						// coordinates for later calls. The clone is disposed once the region
						// exists.
						clip = (GraphicsPath) clip.Clone();
						clip.Transform(t);
					}
					regionRev = gx.Clip;
					gx.Clip = gx.CreateRegion(clip);
					if (clip != m_clip)
						clip.Dispose();
				}
				// The subclass may change CurrentObject, so a non-null previous value is put back
				// afterwards.
				object currentObject = gx.CurrentObject;
				pathRev = GetPath(gx, ref target);
				if (currentObject != null)
					gx.CurrentObject = currentObject;
				if (t != null)
					gx.Transform = savedMatrix2;
				PostPaint(gx);
				if (m_clip != null)
				{
					// The region created above is disposed before the previous clip is restored.
					gx.Clip.Dispose();
					gx.Clip = regionRev;
				}
			}
			if (savedTransform)
				gx.Transform = savedMatrix;

			return pathRev;
		}

		public virtual void Draw(IGraphicsEx gx, ref RectangleF parentTarget, ref RectangleF target,
			float opacity, ShapePaintInfo paintInfo)
		{
			m_arrange = target;
			if (gx == null)
			{
				Paint(null, ref target, null, null, paintInfo);
				return;
			}

			Matrix savedTransform = null;
			bool saveTransform = false;
			GraphicsRegion regionRev = null;
			if ((m_flags & Flags.NeedsTransform) != 0)
			{
				// Transform matrix
				if (parentTarget.Left != target.Left || parentTarget.Top != target.Top)
				{
					savedTransform = gx.Transform;
					saveTransform = true;
					gx.TranslateTransform(target.Left - parentTarget.Left, target.Top - parentTarget.Top, MatrixOrder.Append);
				}
			}
			if (PrePaint(gx))
			{
				bool disposeBrush = false;
				bool disposePen = false;
				bool disposeBrushForPen = false;
				bool hasOpacityMask = false;
				System.Drawing.Brush brush = m_brush;
				System.Drawing.Brush brushForPen = null;
				bool disposeMask = false;
				System.Drawing.Brush maskBrush = null;
				System.Drawing.Pen pen = m_pen;
				// Shape opacity is multiplied by the inherited opacity; for example, 0.5 × 0.8 =
				// 0.4.
				float alpha = m_alpha*opacity;

				if (m_drawBrush != null)
				{
					bool isFinal = false;
					// CreateObject builds a concrete brush for this target and alpha, and sets
					// disposeBrush when this method owns the result.
					brush = (System.Drawing.Brush) m_drawBrush.CreateObject(gx, this, alpha, ref target, -1f, null, ref isFinal, ref disposeBrush);
				}

				if (m_opacityMask != null)
				{
					bool isFinal = false;
					maskBrush = (System.Drawing.Brush)m_opacityMask.CreateObject(gx, this, alpha, ref target, -1f, null, ref isFinal, ref disposeMask);
					// The mask is applied only when a brush came back and the target has area. The
					// bounds are truncated to ints, so a width of 10.7 becomes 10.
					hasOpacityMask = maskBrush != null && target.Width > 0.0f && target.Height > 0.0f;
					if (hasOpacityMask)
					{
						GraphicsEx.OpacityMaskInfo info = new GraphicsEx.OpacityMaskInfo();
						info.Brush = maskBrush;
						info.Bounds = new Rectangle((int) target.X, (int) target.Y, (int) target.Width, (int) target.Height);
						gx.ChangeItem(GraphicsItem.OpacityMask, info);
					}
				}

				bool hasBrushForPen = false;
				// Pen choice: a VectorBrush pen wins. Otherwise m_pen is rebuilt when stroke
				// attributes must be applied or a positive StrokeThickness differs from its width.
				// For example, width 1 and thickness 3 give a new 3 px pen on the same brush,
				// marked OwnPen.
				if (m_drawPen != null)
				{
					pen = (System.Drawing.Pen) m_drawPen.CreateObject(gx, this, alpha, ref target, m_strokeThickness, m_strokeAttr, ref hasBrushForPen, ref disposePen);
				}
				else if ((m_strokeAttr != null && VectorUtils.ShouldApplyStrokeAttributes(m_strokeAttr, m_pen))
					|| (m_pen != null && m_strokeThickness != m_pen.Width && m_strokeThickness > 0.0f))
				{
					m_pen = new Pen(m_pen.Brush, m_strokeThickness);
					if (m_strokeAttr != null)
						VectorUtils.ApplyStrokeAttributes(m_pen, m_strokeAttr);
					pen = m_pen;
					m_flags |= Flags.OwnPen;
				}
				else
				{
					m_flags &= ~Flags.OwnPen;
				}

				// The dash style is forced onto whichever pen is used.
				if (pen != null && pen.DashStyle != m_dashStyle)
					pen.DashStyle = m_dashStyle;

				// Transform arrange rectangle
				Matrix savedMatrix = null;
				Transform transform = m_matrixOperations;
				Matrix t = Transform.GetMatrix(transform, target, new PointF(m_renderTransformOrigin.X - 0.5f, m_renderTransformOrigin.Y - 0.5f));
				if (t != null)
				{
					savedMatrix = gx.Transform;
					t.Multiply(savedMatrix, MatrixOrder.Append);
					gx.Transform = t;
				}
				if (m_clip != null)
				{
					GraphicsPath clip = m_clip;
					if (t != null)
					{
						clip = (GraphicsPath) clip.Clone();
						clip.Transform(t);
					}
					regionRev = gx.Clip;
					gx.Clip = gx.CreateRegion(clip);
					if (clip != m_clip)
						clip.Dispose();
				}

				// Paint is skipped when there is nothing to fill or stroke, unless PaintAlways is
				// set.
				if (brush != null || pen != null || (m_flags & Flags.PaintAlways) != 0)
					Paint(gx, ref target, brush, pen, paintInfo);

				if (t != null)
					gx.Transform = savedMatrix;
				if (brush != null && disposeBrush)
					brush.Dispose();
				if (hasOpacityMask)
				{
					if (disposeMask)
						maskBrush.Dispose();
					gx.ChangeItem(GraphicsItem.OpacityMask, null);
				}
				if (pen != null)
				{
					// When CreateObject reported a brush for the pen, that brush is detached from
					// the graphics and disposed after the pen.
					if (hasBrushForPen)
					{
						disposeBrushForPen = true;
						brushForPen = pen.Brush;
						gx.ChangeItem(GraphicsItem.BrushForPen, null);
					}
					if (disposePen)
						pen.Dispose();
					if (disposeBrushForPen)
						brushForPen.Dispose();
				}
				PostPaint(gx);
				if (m_clip != null)
				{
					gx.Clip.Dispose();
					gx.Clip = regionRev;
				}
			}
			if (saveTransform)
				gx.Transform = savedTransform;
		}

		/// <summary>
		/// Resolves the size constraint against the target and keeps the target's location; margins
		/// are not included.
		/// </summary>
		public virtual RectangleF Bounds(ref RectangleF target)
		{
			SizeF size = m_size.ResolveSize(target);
			return new RectangleF(target.Location, size);
		}

		public virtual void Paint(IGraphicsEx g, ref RectangleF target, Brush brush, Pen pen, ShapePaintInfo paintInfo)
		{
		}

		public virtual GraphicsPath GetPath(IGraphicsEx g, ref RectangleF target)
		{
			return null;
		}

		/// <summary>
		/// Resolves against an origin-based rectangle of the available size, then adds margins. The
		/// X and Width of m_margins go to the width, and the Y and Height go to the height. For
		/// example, 100×50 with margins (5,2,5,2) gives 110×54.
		/// </summary>
		public virtual SizeF Measure(IGraphicsEx gx, SizeF target)
		{
			SizeF size = m_size.ResolveSize(new RectangleF(0.0f, 0.0f, target.Width, target.Height));	
			size.Width+= m_margins.Left + m_margins.Width;
			size.Height+= m_margins.Top + m_margins.Height;
			return size;
		}

		public override RectangleF BoundsArrange
		{
			get { return m_arrange; }
		}

		public virtual object FindChild(string name)
		{
			if (m_name == name)
				return this;
			return null;
		}

		/// <summary>
		/// With disposing false, only the VectorBrush is disposed and the references are kept. With
		/// true, both references are cleared, and m_brush is cleared without being disposed.
		/// </summary>
		public void DisposeBrush(bool disposing)
		{
			if (m_drawBrush != null)
			{
				m_drawBrush.Dispose();
				if (disposing)
					m_drawBrush = null;
			}
			if (disposing)
				m_brush = null;
		}

		/// <summary>
		/// m_pen is disposed only when OwnPen says this shape created it.
		/// </summary>
		private void DisposePen(bool disposing)
		{
			if (m_drawPen != null)
			{
				m_drawPen.Dispose();
				if (disposing)
					m_drawPen=null;
			}

			if (disposing)
			{
				if (m_pen!=null && (m_flags&Flags.OwnPen)!=0)
				{
					m_pen.Dispose();
					m_pen = null;
				}
			}
		}

		/// <summary>
		/// The clip path is released only when disposing is true.
		/// </summary>
		public virtual void Dispose(bool disposing)
		{
			DisposeBrush(disposing);
			DisposePen(disposing);
			if (disposing)
			{
				if (m_clip != null)
					m_clip.Dispose();
			}
		}

		/// <summary>
		/// Visibility is stored as a bit in m_flags.
		/// </summary>
		public bool Visible
		{
			get { return (m_flags & Flags.Visible) != 0; }
			set
			{
				if (value)
					m_flags |= Flags.Visible;
				else
					m_flags &= ~Flags.Visible;
			}
		}

		/// <summary>
		/// Stored in shape coordinates; Draw and GetPath transform a copy of it.
		/// </summary>
		protected System.Drawing.Drawing2D.GraphicsPath m_clip;
		protected PointF m_renderTransformOrigin;
		protected System.Drawing.Brush m_brush;
		/// <summary>
		/// When set, m_drawBrush replaces m_brush at draw time. m_drawPen likewise replaces m_pen.
		/// </summary>
		public VectorBrush m_drawBrush;

		protected System.Drawing.Pen m_pen;
		public VectorBrush m_drawPen;
		StrokeAttributes m_strokeAttr;

		protected string m_name;
		/// <summary>
		/// The last target passed to Draw or GetPath.
		/// </summary>
		protected RectangleF m_arrange;
		internal Flags m_flags;
		protected float m_alpha;
		internal Position m_location;
		internal SizeConstraint m_size;
		internal Transform m_matrixOperations;
		internal DashStyle m_dashStyle;
		internal object m_parentData;

		internal RectangleF m_margins;
		internal float m_strokeThickness;
		BitmapEffect m_effect;
		
		VectorBrush m_opacityMask;

		// Aligmnment
		HorizontalAlignment m_horizontalAlignment;
		VerticalAlignment m_verticalAlignment;
	}
}
