using System.Reflection;

namespace DravoTec.WinForms.Gauge.VectorialEngine {
    /// <summary>
    /// Identifies a blending mode. Colors are mixed in a different way
    /// according to the mode you wish to use.
    /// </summary>
    [Obfuscation(Exclude = true)]
    enum AdobeBlendingMode {

        /// <summary>
        /// The underlying color is lightened.
        /// </summary>
        Screen,

        /// <summary>
        /// The underlying color is multiplied. The result is always the same or darker than the underlying color, and the shape appears to overlay the item.
        /// </summary>
        Multiply,
        
        /// <summary>
        /// No blending is applied.
        /// </summary>
        Normal,
    }
}
