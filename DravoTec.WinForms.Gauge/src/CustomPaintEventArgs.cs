using System;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;

namespace DravoTec.WinForms.Gauge
{
  /// <summary>
  /// The <b>CustomPaintEventArgs</b> type exposes the graphics routine and dimensions used to draw a gauge. Use the Custom Draw event
  /// to customize the appearance of your gauge. 
	/// If you want to use custom paint, you have to add a handling for <a href="Gauge_CustomPaintEvent.htm">Custom Draw</a> event. For more information about the appearance and feel of your 
	/// gauge, see <a href="Style_and_gauge_appearance.htm">Style and gauge appearance</a>.
  /// </summary>
  public sealed class CustomPaintEventArgs : EventArgs
  {
    /// <summary>
    /// Creates new instance of the <b>CustomPaintEventArgs</b> type.
    /// </summary>
    /// <param name="g">
    /// <see cref="Graphics"/> class you need use to draw gauge.
    /// </param>
    /// <param name="size">Size, that gauge have.</param>
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods",
      MessageId = "0")]
    public CustomPaintEventArgs(Graphics g, Size size)
    {
      // Rejected here so that handlers can use Graphics without checking for null.
      if (g == null)
        throw new ArgumentNullException("g");

      // The size is stored as given; no bounds are checked, so Width and Height may be zero or
      // negative.
      m_size = size;

      m_g = g;
    }

    /// <summary>
    /// Gets the width of data area, in pixels.
    /// </summary>
    public int Width
    {
      get { return m_size.Width; }
    }

    /// <summary>
    /// Gets the height of data area, in pixels.
    /// </summary>
    public int Height
    {
      get { return m_size.Height; }
    }

    /// <summary>
    /// Gets the graphics context to use to draw gauge.
    /// </summary>
    public Graphics Graphics
    {
      get { return m_g; }
    }

    #region private data

    readonly Graphics m_g;
    readonly Size m_size;

    #endregion
    
  }
}
