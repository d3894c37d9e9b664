using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Primitives {
    /// <summary>
    /// Represents an element that can be found in gauge trees
    /// </summary>
    public interface ITreeElement : IElement {
        /// <summary>
        /// Gets the root of the gauge, which may be the gauge or a scale
        /// </summary>
        object Root { get;}
    }
}
