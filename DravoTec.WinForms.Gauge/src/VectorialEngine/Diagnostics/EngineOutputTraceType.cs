/*
 * Selects where engine trace output goes; All is Console OR Graphics, which is 0x03.
 */
using System;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Diagnostics {
    [Flags]
    enum EngineOutputTraceType {
        Console = 0x01,
        Graphics = 0x02,
        All = Console | Graphics,
    }
}
