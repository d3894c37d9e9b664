/*
 * Draws a coloured range band on a gauge scale. On a radial scale the band is an arc band or a pie
 * slice, and on a linear scale it is a rectangle. OnUpdate maps the adapter's minimum and maximum
 * values through the scale to build the band path. It hides the leaf when no path results. That
 * same path serves as the hit-test shape and as the shape PostDraw fills. PostDraw picks a solid,
 * hatched or gradient brush. It draws the border either as an outline pen or, when the border is
 * thin compared with the pixel size, as a wider filled band painted underneath.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.HitDetection;

namespace DravoTec.WinForms.Gauge.Tree
{
	sealed class RangeLeaf : GraphicalLeaf
	{
		IRangeLeafAdapter m_adapter;
		Scale m_scale;
        GraphicsPath m_hitZone;
        /// <summary>
        /// Thin-border threshold. For example, a computed pixel size of 2.5 gives a limit of 0.5,
        /// so any applied border thickness below 0.5 is filled rather than stroked.
        /// </summary>
        const float c_brushCompensationFactor = 5f;

		public RangeLeaf(IHitTestTarget target, IRangeLeafAdapter rangeAdapter, Scale scale) : base(target)
		{
			m_adapter = rangeAdapter;
			m_scale = scale;
			if (m_scale is LinearScale)
			{
				// Linear scales draw without antialiasing.
				Antialiasing = TreeLeafAntialiasingType.NoAntialiasing;
			}
		}
		
		private bool BorderVisibility
		{
			get
			{
				// A border counts only when it exists, is visible, and its applied thickness is
				// positive.
				return m_adapter.Border != null && m_adapter.Border.Visible && (m_adapter.Border.AppliedThickness > 0f);
			}
		}

		public override GraphicsPath[] HitTestPaths
		{
			get
			{
                // The element is null before the first update, or when no band could be built.
                return new GraphicsPath[] { m_hitZone };
			}
		}

		protected override void PostDraw(IGraphicsEx g)
		{
            if (m_hitZone == null)
            {
                return;
            }

            float pixelSize = ShareUtils.ComputePixelSize(1, g.Transform);
            // Worked case: a pixel size of 10 and an applied thickness of 1 give 10 / 5 = 2 > 1,
            // so the border is filled.
            bool applyBorderFill = this.BorderVisibility && ((pixelSize / c_brushCompensationFactor) > m_adapter.Border.AppliedThickness);

            if (this.BorderVisibility)
            {
                if (applyBorderFill)
                {
                    // Builds the band inflated by the border thickness and fills it with the
                    // border colour before the band itself. Only the rim outside the band stays
                    // visible.
                    GraphicsPath borderHitZone = this.CreateRangePath(pixelSize, m_adapter.Border.Thickness);

                    if (borderHitZone != null)
                    {
                        Brush borderBrush = new SolidBrush(m_adapter.Border.Color);
                        g.PaintPath(borderBrush, null, borderHitZone);
                        borderBrush.Dispose();
                        borderHitZone.Dispose();
                    }
                }
            }

            Brush brush = null;

			switch (m_adapter.FillType)
			{
				case StripFillType.Gradient:
                    RectangleF gradientRc;

                    if (m_adapter.UseFullRangeForGradient)
                    {
                        // The gradient then spans the band that covers the scale bar, so each
                        // range shows its own slice of one shared gradient.
                        GraphicsPath fullRangeHitZone = RangeLeaf.CreateRangePath(pixelSize, m_scale.Bar.Adapter, m_scale, 0f);
                        gradientRc = fullRangeHitZone.GetBounds();
                        fullRangeHitZone.Dispose();
                    }
                    else
                    {
                        gradientRc = m_hitZone.GetBounds();
                    }

                    // Linear scales use a horizontal gradient and radial scales a diagonal one.
                    LinearGradientMode mode = LinearGradientMode.Horizontal;
                    if (m_scale is RadialScale)
                    {
                        mode = LinearGradientMode.ForwardDiagonal;
                    }

					LinearGradientBrush gradientBrush = new LinearGradientBrush(gradientRc, m_adapter.Color, m_adapter.AlternateColor, mode);
                    brush = gradientBrush;

                    Blend blend = new Blend(1);
                    blend.Factors = new float[] { 0.6f };
                    blend.Positions = new float[] { 0.5f };
                    gradientBrush.Blend = blend;
					break;
				case StripFillType.Pattern:
                    brush = new HatchBrush(m_adapter.Pattern, m_adapter.Color, m_adapter.AlternateColor);
					break;
				case StripFillType.Solid:
				default:
					brush = new SolidBrush(m_adapter.Color);
					break;
			}

            Pen pen = null;
            // The pen is used only when the border is visible and was not already drawn as a fill.
            if (this.BorderVisibility && !applyBorderFill)
            {
                pen = new Pen(m_adapter.Border.AppliedColorImpl, m_adapter.Border.AppliedThickness);
            }

            g.PaintPath(brush, pen, m_hitZone);

            brush.Dispose();
            if (pen != null)
            {
                pen.Dispose();
            }
		}

        private PointF GetCoordinate(RadialPoint pt)
        {
            PointF[] p = new PointF[1];
            p[0] = new PointF(pt.Radius, 0);
            Matrix m = new Matrix();
            m.Reset();
            m.Rotate(pt.Angle);
            m.TransformPoints(p);
            m.Dispose();
            return p[0];
        }

        private abstract class RangePathFactory
        {
            public abstract GraphicsPath CreateRangePath(float inflate);
        }

        private abstract class RadialRangePathFactory : RangePathFactory
        {
            protected readonly float m_startAngle;
            protected readonly float m_sweepAngle;
            protected readonly float m_radius;
            protected readonly float m_thickness;

            protected RadialRangePathFactory(float startAngle, float sweepAngle, float radius, float thickness)
            {
                m_startAngle = startAngle;
                m_sweepAngle = sweepAngle;
                m_radius = radius;
                m_thickness = thickness;
            }

            protected void AddOuterRim(GraphicsPath path, float inflate)
            {
                // Circle centred at the origin, grown by inflate. For example, radius 100 with
                // inflate 2 gives the rectangle (-102,-102,204,204).
                path.AddArc(
                    new RectangleF(
                        -m_radius - inflate,
                        -m_radius - inflate,
                        (m_radius + inflate) * 2f,
                        (m_radius + inflate) * 2f),
                    m_startAngle,
                    m_sweepAngle);
            }
        }

        private class DoughnutRangePathFactory : RadialRangePathFactory
        {
            public DoughnutRangePathFactory(float startAngle, float sweepAngle, float radius, float thickness) : 
                base(startAngle, sweepAngle, radius, thickness)
            {
            }

            public override GraphicsPath CreateRangePath(float inflate)
            {
                GraphicsPath result = new GraphicsPath();
                AddOuterRim(result, inflate);
                // The inner arc runs backwards from the end angle, so joining it to the outer arc
                // traces a closed band. Inflate also shrinks the inner radius: radius 100,
                // thickness 20 and inflate 2 give an outer radius of 102 and an inner radius of
                // 78.
                result.AddArc(
                    new RectangleF(
                        -(m_radius - inflate - m_thickness),
                        -(m_radius - inflate - m_thickness),
                        (m_radius - inflate - m_thickness) * 2f,
                        (m_radius - inflate - m_thickness) * 2f),
                    m_startAngle + m_sweepAngle,
                    -m_sweepAngle);
                return result;
            }
        }

        private class PieRangePathFactory : RadialRangePathFactory
        {
            public PieRangePathFactory(float startAngle, float sweepAngle, float radius, float thickness) : 
                base(startAngle, sweepAngle, radius, thickness)
            {
            }

            public override GraphicsPath CreateRangePath(float inflate)
            {
                RadialPoint firstRadialPoint = new RadialPoint(m_radius + inflate, m_startAngle);
                RadialPoint secondRadialPoint = new RadialPoint(m_radius + inflate, m_startAngle + m_sweepAngle);
                
                GraphicsPath result = new GraphicsPath();
                // Goes from the centre to the rim, follows the rim, then returns to the centre,
                // forming a pie slice.
                result.AddLine(PointF.Empty, firstRadialPoint.CartesianCoordinate);
                AddOuterRim(result, inflate);
                result.AddLine(secondRadialPoint.CartesianCoordinate, PointF.Empty);
                return result;
            }
        }

        private class RectangleRangePathFactory : RangePathFactory
        {
            readonly float m_startAngle;
            readonly float m_endAngle;
            readonly float m_radius;
            readonly float m_thickness;

            public RectangleRangePathFactory(float startAngle, float endAngle, float radius, float thickness)
            {
                m_startAngle = startAngle;
                m_endAngle = endAngle;
                m_radius = radius;
                m_thickness = thickness;
            }

            public override GraphicsPath CreateRangePath(float inflate)
            {
                // Here the two angles are positions along the linear scale, and inflate is not
                // used. For example, start 30, end 10, radius 50 and thickness 8 give the
                // rectangle (10,42,20,8).
                RectangleF rc = new RectangleF(
                    new PointF(Math.Min(m_startAngle, m_endAngle), (m_radius - m_thickness)),
                    new SizeF(Math.Abs(m_startAngle - m_endAngle), m_thickness));

                // A zero width or height gives null instead of a degenerate path.
                if (!rc.IsEmpty)
                {
                    GraphicsPath result = new GraphicsPath();
                    result.AddRectangle(rc);
                    return result;
                }
                return null;
            }
        }

        private static GraphicsPath CreateRangePath(float pixelSize, IRangeLeafAdapter adapter, Scale scale, float inflate)
        {
            // Check if we have to draw range
            if (adapter.MinValue > scale.MaxValue ||
                adapter.MaxValue < scale.MinValue ||
                adapter.MinValue == adapter.MaxValue)
            {
                return null;
            }

            float thickness = adapter.AppliedThickness;
            float radius = adapter.Radius;
            float angle1 = scale.GetCoordinate(adapter.MinValue);
            float angle2 = scale.GetCoordinate(adapter.MaxValue);
            
            RangePathFactory rangePathFactory = null;
            
            if (scale is RadialScale)
            {
                RadialScale rscale = (RadialScale)scale;
                if (rscale.AppliedSweepAngle == 0f)
                {
                    return null;
                }

                // Equal end angles mean an empty range, unless the scale covers a full circle.
                if (angle1 == angle2 && Math.Abs(rscale.AppliedSweepAngle) != 360f)
                {
                    // Empty range
                    return null;
                }

                // A band that comes within a pixel of the centre is drawn as a pie. For example,
                // radius 100, pixel size 1 and thickness 99.5 make the thickness 100.
                if (thickness >= radius - pixelSize)
                {
                    // Make a pie
                    thickness = radius;
                }

                // Compute starting angle
                float startAngle;
                // The sweep is positive where the angle grows from min to max (GetOrientation's
                // Clockwise, as seen on screen). Otherwise it is the same angle minus 360, for
                // example 90 becomes -270.
                if (((RadialScale)scale).GetOrientation(scale.MinValue, scale.MaxValue) == RadialOrientation.Clockwise)
                {
                    startAngle = ShareUtils.ReduceAngle(angle2 - angle1);
                }
                else
                {
                    startAngle = -360f + ShareUtils.ReduceAngle(angle2 - angle1);
                }

                if (thickness == radius)
                {
                    // startAngle holds the sweep computed above, and angle1 is where the band
                    // begins.
                    rangePathFactory = new PieRangePathFactory(angle1, startAngle, radius, thickness);
                }
                else
                {
                    rangePathFactory = new DoughnutRangePathFactory(angle1, startAngle, radius, thickness);
                }
            }
            else
            {
                // treat it as linear
                if (((LinearScale)scale).Size == 0f)
                {
                    // Empty range
                    return null;
                }

                rangePathFactory = new RectangleRangePathFactory(angle1, angle2, radius, thickness);
            }

            if (rangePathFactory != null)
            {
                GraphicsPath result = rangePathFactory.CreateRangePath(inflate);
                if (result != null)
                {
                    // Closes the figure so that fills and hit tests treat the outline as one
                    // closed shape.
                    result.CloseFigure();
                    return result;
                }
                return null;
            }
            else
            {
                return null;
            }
        }

        private GraphicsPath CreateRangePath(float pixelSize, float inflate)
        {
            return RangeLeaf.CreateRangePath(pixelSize, m_adapter, m_scale, inflate);
        }

		public override void OnUpdate(UpdateEventArgs e)
		{
            if (m_hitZone != null)
            {
                // The previous path is disposed before it is replaced.
                m_hitZone.Dispose();
            }
            float pixelSize = ShareUtils.ComputePixelSize(1, e.Transform);
            m_hitZone = this.CreateRangePath(pixelSize, 0f);
			if (m_hitZone == null)
            {
                // A leaf with no band is hidden, so it is neither drawn nor hit.
                this.Visible = false;
            }
            else
            {
                this.Visible = true;
            }

			// The base update runs after the new path and visibility are set.
			base.OnUpdate(e);
		}

	}
}
