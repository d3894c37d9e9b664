using System;
using System.Diagnostics.CodeAnalysis;

namespace DravoTec.WinForms.Gauge
{
  /// <summary>
  /// Provides to indicator event data about originator indicator.
  /// </summary>
  public class IndicatorEventArgs : EventArgs
  {
    /// <summary>
    /// Creates new instance of <b>IndicatorEventArgs</b> type.
    /// </summary>
    /// <param name="indicator">
    /// Indicator that have fired an event.
    /// </param>
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods",
      MessageId = "0")]
    public IndicatorEventArgs(Indicator indicator)
    {
      // A null indicator is rejected, so Indicator never returns null.
      if (indicator == null)
        throw new ArgumentNullException("indicator");
      m_indicator = indicator;
    }

    /// <summary>
    /// Gets the indicator that have fired an event.
    /// </summary>
    public Indicator Indicator
    {
      get
      {
        return m_indicator;
      }
    }

    private readonly Indicator m_indicator;

  }
}
