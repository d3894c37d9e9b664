/*
 * Flag set for the sides a filler covers; IncludeAll is 3, both sides.
 */
using System;

namespace DravoTec.WinForms.Gauge.Customization
{
    [Flags()]
    public enum FillerCoverage
    {
        IncludeNone = 0,
        IncludeLeft = 1,
        IncludeRight = 2,
        IncludeAll = IncludeLeft | IncludeRight
    }
}
