/*
 * Places child shapes at absolute positions inside the canvas area. Attached Left/Top values set
 * on a child are stored in that child's location. When painting, each child's own bounds are moved
 * by that location and then by its margin. It relies on ContainerShape.Draw to set up the
 * transform and clip before PaintChildren runs.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
namespace SysaVo.WinForms.Internal.Vector
{
    internal class Canvas : ContainerShape
    {
        public Canvas(){}
        public override bool HandleChildValue(object child, string property, object value)
        {
            // Attached properties arrive with either the short "C." or the full "Canvas." prefix.
            // Both are stripped, so "C.Left" and "Canvas.Left" reach the same case. Names without
            // a prefix go to the base class.
            if(property.StartsWith("C."))
            {
                int prefixLength = 2;
                property = property.Substring(prefixLength);
            }
            else if(property.StartsWith("Canvas."))
            {
                int prefixLength = 7;
                property = property.Substring(prefixLength);
            }
            else
            {
                return base.HandleChildValue(child, property, value);
            }
            switch(property)
            {
                // A prefixed name other than Left or Top is reported as not handled.
                default:
                    return false;
                case "Left":
                    // A string goes through Unit.Parse and replaces the whole unit. Any other
                    // value is converted to float and written into the existing unit's Value.
                    if(value is string)
                    {
                        ((Shape)child).m_location.x = Unit.Parse((string)value);
                    }
                    else
                    {
                        ((Shape)child).m_location.x.Value = System.Convert.ToSingle(value);
                    }
                    break;
                case "Top":
                    if(value is string)
                    {
                        ((Shape)child).m_location.y = Unit.Parse((string)value);
                    }
                    else
                    {
                        ((Shape)child).m_location.y.Value = System.Convert.ToSingle(value);
                    }
                    break;
            }
            return true;
        }
        public override void PaintChildren(IGraphicsEx graphics, RectangleF bounds, float alpha, bool transformed, ShapePaintInfo info)
        {
            // When ContainerShape.Draw installed a matrix, that matrix already translates to
            // arrange's top-left. The origin is zeroed here so that offset is not applied twice;
            // the size is kept.
            if(transformed)
            {
                float zero = 0f;
                bounds.X = (bounds.Y = zero);
            }
            RectangleF arrrange;
            RectangleF childBounds;
            PointF offset;
            RectangleF margin;
            foreach(Shape shape in shapes)
            {    
                // childBounds keeps the child's unshifted rectangle, while arrrange is moved by
                // the resolved location and then by the margin's top-left. For example, location
                // (10,5) and margin (2,2) move it by (12,7).
                arrrange = shape.Bounds(ref bounds);
                childBounds = arrrange;
                offset = shape.m_location.Locate(bounds.Size); 
                arrrange.Offset(offset);
                margin = shape.Margin;
                arrrange.Offset(margin.Location);
                shape.Draw(graphics, ref childBounds, ref arrrange, alpha, info);
            }
        }
    }
}
