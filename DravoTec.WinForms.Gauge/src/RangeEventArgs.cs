using System;
using System.Diagnostics.CodeAnalysis;

using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge
{
  /// <summary>
  /// Provides to indicator event data about originator range and indicator.
  /// </summary>
  public sealed class RangeEventArgs : IndicatorEventArgs
  {
    /// <summary>
    /// Creates new instance of <b>RangeEventArgs</b> type.
    /// </summary>
    /// <param name="range">
    /// Range that have fired an event.
    /// </param>
    /// <param name="indicator">
    /// Indicator that have fired an event.
    /// </param>
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods",
      MessageId = "0")]
    public RangeEventArgs(IRange range, Indicator indicator)
      : base(indicator)
    {
      // The base constructor has already checked the indicator before this range check runs.
      if (range == null)
        throw new ArgumentNullException("range");
      m_range = range;
    }
    /// <summary>
    /// Gets the range that have fired an event.
    /// </summary>
    public IRange Range
    {
      get
      {
        return m_range;
      }
    }

    private readonly IRange m_range;
  }
}
