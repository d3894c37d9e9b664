/*
 * Adds persistence, an exclude flag and path creation to a vectorial shape.
 */
using System.Drawing.Drawing2D;

using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.VectorialEngine {
    internal interface IVectorialShapeState : IVectorialShape, IPersistable {        
        bool Exclude { get; }
        GraphicsPath CreatePath();
    }
}
