/*
 * Draws a shape whose outline comes from a Geometry object. GeometryShape stores the geometry set
 * through SetValue and hands it the brush and pen in Paint. Geometry subclasses paint themselves:
 * GeometryGroup forwards to each child in order, and RectangleGeometry paints one rectangle parsed
 * from its Rect value.
 */
using System.Drawing;
using System.Collections.Generic;
namespace SysaVo.WinForms.Internal.Vector
{
	internal class GeometryShape : Shape
	{
		public GeometryShape() : base(Shape.Flags.None){}
		public Geometry GetGeometry(){ return geometry; }
		public void PaintShape(IGraphicsEx graphics, RectangleF bounds)
		{
			ShapePaintInfo info = new ShapePaintInfo();
			// bounds serves as both the layout and the arrange rectangle, with full opacity and
			// fresh paint info, so the shape can be drawn outside any container.
			Draw(graphics, ref bounds, ref bounds, 1, info);
		}
        public override bool ParseValue(string name, string value)
        {
            return base.ParseValue(name, value);
        }
		public override bool SetValue(string property, object value)
		{
			switch(property)
			{
			case "Geometry":
				geometry = (Geometry)value;
				break;
			// Brush is an alias for Fill, so both names set the same base property.
			case "Brush":
				return base.SetValue("Fill", value);
			default:
				return base.SetValue(property, value);
			}
			return true;
		}
		public override void Paint(IGraphicsEx graphics, ref RectangleF bounds, Brush brush, Pen pen, ShapePaintInfo info)
		{
			geometry.PaintGeometry(graphics, brush, pen);
		}
		private Geometry geometry;
	}
	internal abstract class Geometry : XamlObject
	{
		protected Geometry(){}
		internal abstract void PaintGeometry(IGraphicsEx graphics, Brush brush, Pen pen);
	}
	internal class GeometryGroup : Geometry, IXamlObject
	{
		public GeometryGroup()
		{
			children = new List<Geometry>();
		}
		public override bool AddChild(object child)
		{
			children.Add((Geometry)child);
			return true;
		}
		/// <summary>
		/// The explicit IXamlObject member forwards to the public override, so calls made through
		/// the interface behave the same.
		/// </summary>
		bool IXamlObject.AddChild(object child)
		{
			return this.AddChild(child);
		}
		internal override void PaintGeometry(IGraphicsEx graphics, Brush brush, Pen pen)
		{
			foreach(Geometry child in children)
			{
				// Every child is painted with the same brush and pen, in the order the children
				// were added.
				child.PaintGeometry(graphics, brush, pen);
			}
		}
		private List<Geometry> children;
	}
	internal class RectangleGeometry : Geometry, IXamlObject
	{
		internal override void PaintGeometry(IGraphicsEx graphics, Brush brush, Pen pen)
		{
			graphics.PaintRectangle(brush, pen, rect);
		}
		public override bool ParseValue(string name, string value)
		{
			switch(name)
			{
				default:
					return base.ParseValue(name, value);
				case "Rect":
					// Until Rect is parsed, the rectangle keeps its default of all zeros.
					rect = VectorUtils.ParseRectangleF(value);
					break;
			}
			return true;
		}
		bool IXamlObject.ParseValue(string name, string value)
		{
			return this.ParseValue(name, value);
		}
		private RectangleF rect;
	}
}
