using System;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Labeling;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.HitDetection
{
  /// <summary>
  /// This class represents a base value hit test target.
  /// </summary>
  /// <remarks>
  /// A base value hit test target represents an target which is associated to a value.
  /// For exmple to a scale or an indicator.
  /// </remarks>
  public class BaseValueHitZoneTarget : BaseHitTestTarget, IHitTestTarget, IElement, IGaugeServiceProviderContainer
  {
    /// <summary>
    /// The value is fixed at construction and cannot change afterwards.
    /// </summary>
    internal BaseValueHitZoneTarget(IElement element, double value) : base(element)
    {
      m_value = value;
    }

    /// <summary>
    /// Gets the value.
    /// </summary>
    public double Value
    {
      get { return m_value; }
    }

    private double m_value;
  }

  /// <summary>
  /// This class represents a tickmark hit zone target.
  /// </summary>
  public sealed class TickmarkHitZoneTarget : BaseValueHitZoneTarget
  {
    internal TickmarkHitZoneTarget(Tickmark tickmark, double value) : base(tickmark, value)
    {
    }

    /// <summary>
    /// Gets the tickmark.
    /// </summary>
    public Tickmark Tickmark
    {
      // This is never null, because the constructor only accepts a Tickmark.
      get { return Element as Tickmark; }
    }

    /// <summary>
    /// Gets the range.
    /// </summary>
    public BaseSection Range
    {
      // This reads the section related to the tickmark each time, so it reflects the current state
      // of the tickmark.
      get { return Tickmark.RelatedBaseSection; }
    }
  }

  /// <summary>
  /// This class represents a border hit target.
  /// </summary>
  public class BorderHitTestTarget : BaseHitTestTarget
  {
    #region constructors

    /// <summary>
    /// Initializes a new instance.
    /// </summary>
    internal BorderHitTestTarget(Border border, BorderZone zone) : base(border)
    {
      // The border is kept with its concrete type so that its own tool tip can be read.
      m_border = border;
      m_zone = zone;
    }

    #endregion

    #region internal properties

    internal override string DefaultToolTip
    {
      get
      {
        // Every zone except Glare uses the tool tip of the border itself; Glare falls back to an
        // empty default.
        if (Zone != BorderZone.Glare)
          return ((IHitTestTarget)m_border).ToolTip;
        return base.DefaultToolTip; ;
      }
    }

    #endregion

    #region public properties

    /// <summary>
    /// Gets the zone.
    /// </summary>
    /// <value>The zone.</value>
    public BorderZone Zone
    {
      get { return m_zone; }
    }

    public override string ToString()
    {
      return String.Format("{0} ({1})", GetType().Name, Zone);
    }

    #endregion

    #region private fields

    private Border m_border;
    private BorderZone m_zone;

    #endregion

  }

  /// <summary>
  /// This class represents a label hit zone target.
  /// </summary>
  public sealed class LabelHitZoneTarget : BaseValueHitZoneTarget
  {
    #region constructors

    /// <summary>
    /// Initializes a new instance.
    /// </summary>
    /// <remarks>The hint of the labellable object is used.</remarks>
    internal LabelHitZoneTarget(ILabeledElementContainer labelContainer, string displayedText, double value) : base(labelContainer.LabeledElement, value)
    {
      // The text is stored as it was shown when the target was built, separate from the numeric
      // value.
      m_displayedText = displayedText;
      m_labelContainer = labelContainer;
    }

    #endregion

    #region public properties

    /// <summary>
    /// Gets the object for wich a label is associated.
    /// </summary>
    public ILabeledElement LabeledObject
    {
      get { return m_labelContainer.LabeledElement; }
    }

    /// <summary>
    /// Gets the displayed text.
    /// </summary>
    public string DisplayedText
    {
      get { return m_displayedText; }
    }

    public override string ToString()
    {
      return String.Format("{0} (Text: {1})", GetType().Name, DisplayedText);
    }

    #endregion

    #region fields

    private readonly ILabeledElementContainer m_labelContainer;
    private readonly string m_displayedText;

    #endregion
  }

  /// <summary>
  /// Represents a null hit zone.
  /// </summary>
  internal class NullHitTestTarget : IHitTestTarget, IElement, IGaugeServiceProviderContainer
  {
    #region contructor

    /// <summary>
    /// The private constructor means NullTarget is the only instance.
    /// </summary>
    private NullHitTestTarget() { }

    #endregion

    #region static fields

    /// <summary>
    /// The unique instance of NullHitTestTarget.
    /// </summary>
    public static NullHitTestTarget NullTarget;

    #endregion

    #region IHitTestTarget implementation

    string IHitTestTarget.DisplayedToolTip
    {
      // Only this member works; every other member throws, so callers must check for NullTarget
      // before using it as an element.
      get { return "NullHitZone"; }
    }

    string IHitTestTarget.ToolTip
    {
      get { throw new NotImplementedException(); }
      set { throw new NotImplementedException(); }
    }

    #endregion

    #region IElement implementation
    BaseGauge IElement.RelatedGauge { get { throw new NotImplementedException(); } }
    void IElement.InvalidateGauge()
    {
      throw new NotImplementedException();
    }
    #endregion

    #region IGaugeServiceProviderContainer Members

    object IGaugeServiceProviderContainer.GetProvider()
    {
      throw new NotImplementedException();
    }

    #endregion

    /// <summary>
    /// Initializes the static fields.
    /// </summary>
    static NullHitTestTarget()
    {
      NullTarget = new NullHitTestTarget();
    }
  }
}
