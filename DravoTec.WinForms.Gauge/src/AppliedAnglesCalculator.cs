namespace DravoTec.WinForms.Gauge {
  using System;
  using System.Drawing;
  using System.Drawing.Drawing2D;
  using DravoTec.WinForms.Gauge.Customization;
  using SysaVo.WinForms.Internal;

  /// <summary>
  /// This class is responsible for the computation of the start and sweep angles,
  /// to be used when drawing radial scales.
  /// </summary>
  /// <remarks>
  /// We are not using the start and sweep angles of the radial scale as they are defined.
  /// The reason is that for gauges with a radial border with an allowable start and sweep angle,
  /// all the radial scales drawn against the border need to fall within the geometrical pie
  /// defined by the border's allowable start and sweep angles.
  /// </remarks>
  internal class AppliedAnglesCalculator {
    private readonly IAppliedAnglesInput m_input;
    private float m_appliedStartAngle;
    private float m_appliedSweepAngle;
    private AllowableAngleResults m_results;
    private bool m_isComputed;

    /// <summary>
    /// Initializes a new instance of this class.
    /// </summary>
    /// <param name="input">The input method used to compute the two angles.</param>
    public AppliedAnglesCalculator(IAppliedAnglesInput input) {
      m_input = input;
      m_isComputed = false;
    }

    /// <summary>
    /// Gets the start angle of the gauge to be used when drawing the radial scale.
    /// </summary>
    public float AppliedStartAngle {
      get {
        if (!m_isComputed) {
          Compute();
        }
        return m_appliedStartAngle;
      }
    }

    /// <summary>
    /// Gets the sweep angle of the gauge to be used when drawing the radial scale.
    /// </summary>
    public float AppliedSweepAngle {
      get {
        if (!m_isComputed) {
          Compute();
        }
        return m_appliedSweepAngle;
      }
    }

    /// <summary>
    /// Gets the results - which angles are valid, specific angles or the unrelated default angles.
    /// </summary>
    public AllowableAngleResults Results {
      get {
        if (!m_isComputed) {
          Compute();
        }
        return m_results;
      }
    }

    /// <summary>
    /// Resets the computation resulsts.
    /// </summary>
    public void ResetComputation() {
      m_isComputed = false;
    }

    /// <summary>
    /// Results are cached until ResetComputation is called, so every getter calls this at most once
    /// per reset; call it again after the scale angles, the border or the performance settings
    /// change.
    /// </summary>
    public void Compute() {
      var border = (MetaDataRadialBorder)m_input.RelatedScale.RelatedGauge.GetBorder().GetLibraryItem();
      if (NeedToComputeAppliedAngles(border)) {
        // Things can go wrong when the radial border is not visible, so don't play with the sweep angle when we don't need to.
        ComputeResults(border);
        AdjustAngles(border);
      }
      else {
        m_appliedStartAngle = m_input.StartAngle;
        m_appliedSweepAngle = m_input.SweepAngle;
        m_results = AllowableAngleResults.StartAndSweepAnglesInRange;
      }
      m_isComputed = true;
    }

    /// <summary>
    /// All four conditions must hold: the performance flag is on, the border does not ignore its
    /// allowable angles, the scale pivot is PointF.Empty and the border is visible. Otherwise the
    /// scale's own angles are used unchanged.
    /// </summary>
    private bool NeedToComputeAppliedAngles(MetaDataRadialBorder border) {
      // When the radial scale does not use the default pivot (because it means the scale is not docked against the border).
      // The radial border is not visible.
      return (AssemblySettings.Current.PerformanceSettings & PerformanceSettings.AppliedStartAndSweepAngle)!=0 &&
             !border.IgnoreAllowableStartAndSweepAngle && m_input.RelatedScale.Pivot == PointF.Empty && m_input.RelatedScale.RelatedGauge.GetBorder().Visible;
    }

    /// <summary>
    /// Checks are tried in a fixed order, and the first match wins: the whole pie, then the start
    /// angle alone, then docking against the allowable start, then against the allowable end. If
    /// none matches, the result stays OutOfRange.
    /// </summary>
    private void ComputeResults(MetaDataRadialBorder border) {
      m_results = AllowableAngleResults.StartAndSweepAnglesOutOfRange;
      var borderPie = new GeometricalPie(border.AllowableStartAngle, border.AllowableSweepAngle);
      var pie = new GeometricalPie(m_input.StartAngle, m_input.SweepAngle);
      if (borderPie.Contains(pie)) {
        // The specified start and sweep angles will work.
        m_results = AllowableAngleResults.StartAndSweepAnglesInRange;
        return;
      }
      if (borderPie.Contains(m_input.StartAngle)) {
        // Only the specified start angle applies - combined with a sweep angle
        // calculated in order for the gauge to end at the same angle as allowed by the method too.
        m_results = AllowableAngleResults.StartAngleInRange;
        return;
      }
      // Models the scale's sweep laid alongside the border's allowable start angle, as
      // AdjustAngles applies it. For example, with allowable start 30 and sweep 40, the candidate
      // pie runs from 350 to 30.
      var geometricalPieIfScaleDockAgainstAllowableStartAngle =
        new GeometricalPie(border.AllowableStartAngle, -Math.Abs(m_input.SweepAngle));
      if (borderPie.Contains(geometricalPieIfScaleDockAgainstAllowableStartAngle)) {
        m_results = AllowableAngleResults.SweepAngleInRangeIfScaleDockAgainstAllowableStartAngle;
        return;
      }
      var geometricalPieIfScaleDockAgainstAllowableEndAngle =
        new GeometricalPie(border.AllowableStartAngle + border.AllowableSweepAngle, Math.Abs(m_input.SweepAngle));
      if (borderPie.Contains(geometricalPieIfScaleDockAgainstAllowableEndAngle)) {
        m_results = AllowableAngleResults.SweepAngleInRangeIfScaleDockAgainstAllowableEndAngle;
      }
    }

    /// <summary>
    /// Every AllowableAngleResults value must have a case here; any new value reaches the default
    /// branch and throws.
    /// </summary>
    private void AdjustAngles(MetaDataRadialBorder border) {
      switch (m_results) {
        case AllowableAngleResults.StartAndSweepAnglesOutOfRange:
          m_appliedStartAngle = border.AllowableStartAngle;
          m_appliedSweepAngle = border.AllowableSweepAngle;
          return;
        case AllowableAngleResults.StartAndSweepAnglesInRange:
          m_appliedStartAngle = m_input.StartAngle;
          m_appliedSweepAngle = m_input.SweepAngle;
          return;
        case AllowableAngleResults.StartAngleInRange:
          m_appliedStartAngle = m_input.StartAngle;
          if (m_input.SweepAngle >= 0) {
            // The applied sweep runs from the scale start to an edge of the border pie, on the
            // side its sign points to. For example, with start 100, allowable start 30 and
            // positive sweep, the sweep is 290.
            m_appliedSweepAngle = ShareUtils.ReduceAngle(border.AllowableStartAngle - m_input.StartAngle);
          }
          else {
            m_appliedSweepAngle = border.AllowableStartAngle + border.AllowableSweepAngle - m_input.StartAngle;
          }
          // After reduction, a full turn of plus or minus 360 means start and end coincide.
          m_appliedSweepAngle = ShareUtils.ReduceSweepAngle(m_appliedSweepAngle);
          if (m_appliedSweepAngle == -360 || m_appliedSweepAngle == 360) {
            // Scale should not be drawn to avoid overlapping cut areas.
            m_appliedSweepAngle = 0;
          }
          return;
        case AllowableAngleResults.SweepAngleInRangeIfScaleDockAgainstAllowableStartAngle:
          if (m_input.SweepAngle < 0) {
            m_appliedStartAngle = border.AllowableStartAngle;
          }
          else {
            // Moves the start back by the sweep so that the scale ends at the allowable start
            // angle. For example, 30 - 40 gives a start of 350 after reduction.
            m_appliedStartAngle = ShareUtils.ReduceAngle(border.AllowableStartAngle - m_input.SweepAngle);
          }
          m_appliedSweepAngle = m_input.SweepAngle;
          return;
        case AllowableAngleResults.SweepAngleInRangeIfScaleDockAgainstAllowableEndAngle:
          if (m_input.SweepAngle > 0) {
            m_appliedStartAngle = ShareUtils.ReduceAngle(border.AllowableStartAngle + border.AllowableSweepAngle);
          }
          else {
            m_appliedStartAngle = ShareUtils.ReduceAngle(border.AllowableStartAngle + border.AllowableSweepAngle - m_input.SweepAngle);
          }
          m_appliedSweepAngle = m_input.SweepAngle;
          return;
        default:
          throw new NotImplementedException();
      }
    }

    /// <summary>
    /// Represents a geometrical pie.
    /// </summary>
    internal class GeometricalPie {
      private readonly float m_startAngle;
      private readonly float m_sweepAngle;

      /// <summary>
      /// Angles are normalized on construction. A negative sweep is kept here and is only flipped
      /// by the StartAngle and SweepAngle getters.
      /// </summary>
      public GeometricalPie(float startAngle, float sweepAngle) {
        m_startAngle = ShareUtils.ReduceAngle(startAngle);
        m_sweepAngle = ShareUtils.ReduceSweepAngle(sweepAngle);
      }
      /// <summary>
      /// For a negative sweep, this reports the equivalent counter-sweep start. For example, start
      /// 10 with sweep -30 reads as start 340 with sweep 30.
      /// </summary>
      public float StartAngle {
        get {
          return (m_sweepAngle < 0) ? ShareUtils.ReduceAngle(m_startAngle + m_sweepAngle) : m_startAngle;
        }
      }
      public float SweepAngle {
        get {
          return (m_sweepAngle < 0) ? -m_sweepAngle : m_sweepAngle;
        }
      }

      /// <summary>
      /// Draws a translucent bounding rectangle and a ring segment of radius 0.9 to 1.1 around the
      /// origin, with no scaling.
      /// </summary>
      public void Draw(IGraphicsEx g, Color color) {
        using (GraphicsPath path = CreatePath()) {
          RectangleF bounds = path.GetBounds();
          using (Brush brush = new SolidBrush(Color.FromArgb(100, color))) {
            g.PaintRectangle(brush, null, bounds);
          }
          using (Brush brush = new SolidBrush(color)) {
            g.PaintPath(brush, null, path);
          }
        }
      }

      private GraphicsPath CreatePath() {
        GraphicsPath path = new GraphicsPath();
        path.AddArc(new RectangleF(new PointF(-1.1f, -1.1f), new SizeF(2.2f, 2.2f)), StartAngle, SweepAngle);
        path.AddArc(new RectangleF(new PointF(-0.9f, -0.9f), new SizeF(1.8f, 1.8f)), StartAngle + SweepAngle, -SweepAngle);
        path.CloseFigure();
        return path;
      }

      /// <summary>
      /// Gets a value indicating whether the specified angle for whatever sweep angle (within the normalized interval [0, 360) for both parameters)
      /// falls within the geometrical pie.
      /// </summary>
      /// <param name="angle">The angle to check.</param>
      /// <returns><c>true</c> when <code>angle</code> falls within the geometrical pie, <c>false</c> otherwise.</returns>
      public bool Contains(float angle) {
        // Rotates both values so that the pie starts at 0, then compares them on [0, 360). For
        // example, with start 350 and sweep 20, angle 5 becomes 15, which is at most 20.
        float delta = 360 - StartAngle;
        return ShareUtils.ReduceAngle(angle + delta) <= ShareUtils.ReduceAngle(SweepAngle + StartAngle + delta);
      }

      /// <summary>
      /// Gets a value indicating whether the geometrical pie specified as a parameter falls within this one.
      /// </summary>
      public bool Contains(GeometricalPie pie) {
        // An empty pie is contained in anything, while a non-empty pie never fits in an empty one.
        if (pie.SweepAngle == 0) {
          return true;
        }
        if (SweepAngle == 0) {
          return false;
        }
        if (pie.StartAngle == StartAngle && pie.SweepAngle == SweepAngle) {
          return true;
        }
        if (SweepAngle < pie.SweepAngle) {
          return false;
        }
        // The start, end and midpoint must all lie inside. The midpoint separates a pie that fits
        // from one that wraps the other way around the circle between the same endpoints.
        return Contains(pie.StartAngle) &&
               Contains(ShareUtils.ReduceAngle(pie.StartAngle + pie.SweepAngle)) &&
               Contains(ShareUtils.ReduceAngle(pie.StartAngle + pie.SweepAngle / 2));
      }
    }
  }
}
