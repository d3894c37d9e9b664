/*
 * Lets a colorable element expose several applied colors, each paired with a vectorial mask type.
 */
using System.Drawing;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge.Primitives {
    internal interface ISupportSeveralColors : IColorable {
        Color[] AppliedColors { get;}
        MaskTypes[] Masks { get;}
    }
}
