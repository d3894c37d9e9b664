using System.ComponentModel;

namespace DravoTec.WinForms.Gauge.Primitives {
    /// <summary>
    /// Defines an element which works in a scale
    /// </summary>
    /// <remarks>IScaleElement is usually used internally, but you may use them
    /// in tree editors, since they can differentiate an element of a gauge and an
    /// element of a scale, if you don't want graphical items to be shared
    /// amongst all the scales of the gauge</remarks>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public interface IScaleElement : IViewable {
        /// <summary>Gets the parent scale the element is used in</summary>
        Scale ParentScale { get; set;}
    }
}
