using System;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Labeling;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.HitDetection
{
  /// <summary>
  /// This class represents a generic hit test target.
  /// </summary>
  /// <remarks>
  /// A hit test target corresponds to an (invisible) element inside
  /// a gauge that has some attributes associated, most often it
  /// has a hint.
  /// </remarks>
  public abstract class BaseHitTestTarget : IHitTestTarget, IElement, IGaugeServiceProviderContainer 
  {
    #region constructors

    /// <summary>
    /// Initializes a new instance.
    /// </summary>
    /// <param name="element">The element.</param>
    protected BaseHitTestTarget(IElement element)
    {
      m_toolTipModified = false;
      m_element = element;
    }


    #endregion

    #region public properties

    /// <summary>
    /// Gets or sets the tool tip attached to the hit test target.
    /// </summary>
    /// <remarks>
    /// If the value is not set the default tool tip is displayed.
    /// </remarks>
    public string ToolTip
    {
      get
      {
        // Once set, even to null, the stored value replaces the default; null reads as an empty
        // string.
        if (m_toolTipModified)
          if (m_toolTip != null)
            return m_toolTip;
          else
            return String.Empty;

        // Until the setter is called, the default tool tip of the subtype is returned.
        return DefaultToolTip;
      }
      set
      {
        m_toolTip = value;
        m_toolTipModified = true;
      }
    }
    #endregion

    #region internal properties

    /// <summary>
    /// Gets the element.
    /// </summary>
    protected IElement Element
    {
      get { return m_element; }
    }

    internal virtual string DefaultToolTip
    {
      get { return String.Empty; }
    }
    #endregion

    #region IHitTestTarget implementation

    string IHitTestTarget.DisplayedToolTip
    {
      // The displayed text is computed from this target by GaugeUtils, not read from ToolTip
      // directly.
      get { return GaugeUtils.DisplayedToolTip(this); }
    }

    #region IElement implementation
    BaseGauge IElement.RelatedGauge
    {
      get { return m_element.RelatedGauge; }
    }
    #endregion

    #region IGaugeServiceProviderContainer Members

    object IGaugeServiceProviderContainer.GetProvider()
    {
      // The provider comes from the related gauge, which must implement
      // IGaugeServiceProviderContainer or the cast throws.
      return ((IGaugeServiceProviderContainer)m_element.RelatedGauge).GetProvider();
    }

    #endregion

    void IElement.InvalidateGauge()
    {
      m_element.InvalidateGauge();
    }

    #endregion
    
    #region fields

    private readonly IElement m_element;
    private string m_toolTip;
    private bool m_toolTipModified;

    #endregion
  }
}
