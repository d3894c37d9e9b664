/*
 * Bit flags naming the parts of a vectorial shape that a mask can target; values combine by OR.
 */
using System;
using System.Reflection;

namespace DravoTec.WinForms.Gauge.VectorialEngine {
    [Flags]
    [Obfuscation(Exclude = true)]
    enum MaskTypes {
        /// <summary>
        /// None (0) matches no part, so test these flags with a bitwise AND rather than equality.
        /// </summary>
        None = 0x0,
        Color = 0x01,
        InsideColor = 0x02,
        Glare = 0x04,
        LightEffect = 0x08,
        InsideBorder = 0x10,
        OutsideBorder = 0x20,
        BorderClipping = 0x40,
        Shadow = 0x80,
        ShapeIndex = 0x100,
        CapColor = 0x200,
        Spacer = 0x400,
        SpecialEffects = 0x800,
        AlternateInsideColor = 0x1000,
    }
}
