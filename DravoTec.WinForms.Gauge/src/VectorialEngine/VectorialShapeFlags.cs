/*
 * Bit flags for a vectorial shape's brush, pen, gradient, mask and style; None is 0.
 */
using System;

namespace DravoTec.WinForms.Gauge.VectorialEngine {
    [Flags]
    enum VectorialShapeFlags {
        None = 0x00,
        OwnBrush = 0x01,
        OwnPen = 0x02,
        GradientBrush = 0x04,
        Mask = 0x08,
        HasStyle = 0x10,
    }
}
