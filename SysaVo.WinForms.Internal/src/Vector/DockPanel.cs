/*
 * Lays out children by docking. Each child, in list order, takes a strip from one edge of the
 * remaining area or fills that area, with its size resolved against it. The attached
 * DockPanel.Dock value stored in each child's parent data chooses the edge. Bit flags in the Dock
 * enum decide which dimension shrinks and which margins apply.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
namespace SysaVo.WinForms.Internal.Vector
{
    internal class DockPanel : ContainerShape
    {
        public DockPanel(){}
        public override bool HandleChildValue(object child, string property, object value)
        {
            // Only the exact name "DockPanel.Dock" is handled. A string value is parsed by name
            // with Enum.Parse, which throws ArgumentException for an unknown name; any other value
            // is cast directly.
            switch(property)
            {
                default:
                    return false;
                case "DockPanel.Dock":
                    if(value is string)
                    {
                        ((Shape)child).m_parentData = (DockPanel.Dock)System.Enum.Parse(typeof(DockPanel.Dock), (string)value);
                    }
                    else
                    {
                        ((Shape)child).m_parentData = (DockPanel.Dock)value;
                    }
                    break;
            }
            return true;
        }
        public override void PaintChildren(IGraphicsEx graphics, RectangleF bounds, float alpha, bool transformed, ShapePaintInfo info)
        {
            Shape shape = null;
            RectangleF childBounds = default(RectangleF);
            DockPanel.Dock dock = DockPanel.Dock.Left;
            SizeF size = default(SizeF);
            float width = 0f;
            float height = 0f;
            int index = 0;
            while (index < this.shapes.Count)
            {
                shape = this.shapes[index];
                // A child without a Dock value set fills the remaining space.
                dock = shape.m_parentData is DockPanel.Dock ? (DockPanel.Dock)shape.m_parentData : DockPanel.Dock.Fill;
                // childBounds starts as the whole remaining area. The branches below narrow it to
                // a strip and shrink bounds by the same amount.
                childBounds = bounds;
                size = shape.m_size.ResolveSize(bounds);
                // Left and Right carry the Vertical bit and consume width; Top and Bottom carry
                // Horizontal and consume height. Fill has neither bit, so it gets the full
                // remaining area and does not shrink it.
                if ((dock & DockPanel.Dock.Vertical) != 0)
                {
                    width = size.Width;
                    // Any vertical dock other than Left sits against the right edge. For example,
                    // remaining X=20 and Width=80 with a Right child of width 10 give childBounds
                    // X=90, Width=10, leaving Width=70. A Left child instead moves the remaining X
                    // to the right.
                    if (dock != DockPanel.Dock.Left)
                    {
                        childBounds.X = bounds.Right - width;
                    }
                    else
                    {
                        bounds.X += width;
                    }
                    bounds.Width -= width;
                    childBounds.Width = width;
                }
                else if ((dock & DockPanel.Dock.Horizontal) != 0)
                {
                    height = size.Height;
                    if (dock != DockPanel.Dock.Top)
                    {
                        childBounds.Y = bounds.Bottom - height;
                    }
                    else
                    {
                        bounds.Y += height;
                    }
                    bounds.Height -= height;
                    childBounds.Height = height;
                }
                // Top, Bottom and Fill apply horizontal margins: the left margin shifts and
                // narrows the child, and the right margin, stored in Width, narrows it further.
                if ((dock & DockPanel.Dock.AdjustWidth) != 0)
                {
                    if (shape.m_margins.X != 0f)
                    {
                        childBounds.X += shape.m_margins.X;
                        childBounds.Width -= shape.m_margins.X;
                    }
                    childBounds.Width -= shape.m_margins.Width;
                }
                // Left, Right and Fill apply vertical margins the same way, with the top margin in
                // Y and the bottom margin in Height.
                if ((dock & DockPanel.Dock.AdjustHeight) != 0)
                {
                    if (shape.m_margins.Y != 0f)
                    {
                        childBounds.Y += shape.m_margins.Y;
                        childBounds.Height -= shape.m_margins.Y;
                    }
                    childBounds.Height -= shape.m_margins.Height;
                }
                // The child receives the remaining area after its own strip has been removed, plus
                // its strip as the arrange rectangle.
                shape.Draw(graphics, ref bounds, ref childBounds, alpha, info);
                index++;
            }
        }
        /// <summary>
        /// Bit layout: 16 Horizontal and 32 Vertical pick the axis, 256 AdjustWidth and 512
        /// AdjustHeight pick the margins, and 1 End marks the right or bottom edge. For example,
        /// Right = 512+32+1.
        /// </summary>
        private enum Dock
        {
            Fill = 768,
            Left = 544,
            Top = 272,
            Right = 545,
            Bottom = 273,
            AdjustWidth = 256,
            AdjustHeight = 512,
            Horizontal = 16,
            Vertical = 32,
            End = 1
        }
    }
}
