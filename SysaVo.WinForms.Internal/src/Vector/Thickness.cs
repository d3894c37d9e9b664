/*
 * Holds a rectangle parsed from a child's string form; each AddChild replaces the previous value,
 * and Rect returns the latest one.
 */
using SysaVo.WinForms;
using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
    public sealed class Thickness : XamlObject
    {
        public RectangleF Rect => rect;
        public override bool AddChild(object child)
        {
            rect = VectorUtils.ParseRectangleF(child.ToString());
            return true;
        }
        private RectangleF rect;
    }
}
