using System.IO;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge {
    /// <summary>
    /// Defines the event handler that is used whenever
    /// a drawing is required.
    /// </summary>
    public delegate void IndicatorEventHandler(object sender, IndicatorEventArgs e);

    /// <summary>
    /// The delegate that refers the event handler associated to the 
    /// GetToolTipEvent.
    /// </summary>
    public delegate void GetTipEventHandler(object sender, GetTipEventArgs e);

    /// <summary>
    /// The delegate that refers the event handler associated to
    /// range events.
    /// </summary>
    public delegate void RangeEventHandler(object sender, RangeEventArgs e);
}

namespace DravoTec.WinForms.Gauge.Internal
{
    /// <summary>
    /// Identifies which kind of object a reference points to.
    /// </summary>
    public enum DelayedReferenceType
    {
        Scale,
        Gauge,
        Indicator,
        Strip,
        Section
    }

    /// <summary>
    /// Builds a reader or a writer over a stream the caller supplies. The stream must be readable
    /// for the reader and writable for the writer.
    /// </summary>
    public interface IPersistBaseFactory
    {
        IPersistBase CreateBinaryReader(Stream stream);
        IPersistBase CreateBinaryWriter(Stream stream);
    }
}
