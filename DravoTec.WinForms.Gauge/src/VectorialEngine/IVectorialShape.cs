using System;
using System.Drawing;
using System.Drawing.Drawing2D;

using DravoTec.WinForms.Gauge.VectorialEngine.Serialization;

namespace DravoTec.WinForms.Gauge.VectorialEngine {
    /// <summary>
    /// Identifies a flexible vectorial shape which can be edited at any time.
    /// </summary>
    internal interface IVectorialShape : IDisposable {
        /// <summary>
        /// Combination of VectorialShapeFlags describing which drawing resources the shape holds.
        /// </summary>
        VectorialShapeFlags Flags { get;}
        PenState Pen { get;}
        VectorialOpacity Opacity { get;}
        Color Color { get;}
        string BrushName { get;}
        /// <summary>
        /// Mask bits that the visibility toggles on IMaskable act on.
        /// </summary>
        MaskTypes Masks { get;}
        string Id { get;}
        /// <summary>
        /// How the shape's colour mixes with what lies beneath it.
        /// </summary>
        AdobeBlendingMode BlendingMode { get;}
        bool Visible { get; set; }
    }
    
}
