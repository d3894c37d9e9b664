/*
 * Base for shapes that hold and paint other shapes. Children are added in order to a shared list.
 * Draw saves the graphics transform and clip, installs this container's own transform and clip,
 * lets the subclass lay out and draw children through PaintChildren, then restores both. GetPath
 * uses the same transform setup around CreateClipPath. FindChild and Dispose walk the child list
 * recursively.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections.Generic;

namespace SysaVo.WinForms.Internal.Vector
{
	internal abstract class ContainerShape : Shape
	{
		/// <summary>
		/// Child shapes in insertion order; subclasses read it in PaintChildren to lay out and draw
		/// each child.
		/// </summary>
		protected List<Shape> shapes;
		/// <summary>
		/// Called by Draw with the transform and clip already applied. transformed tells the
		/// subclass whether arrange's top-left is already part of the graphics transform.
		/// </summary>
		public abstract void PaintChildren(IGraphicsEx graphics, RectangleF bounds, float alpha, bool transformed, ShapePaintInfo info);
		protected ContainerShape() : base(Shape.Flags.None)
		{
			shapes = new List<Shape>();
		}
		public override bool AddChild(object child)
		{
			// The cast throws InvalidCastException for a child that is not a Shape.
			shapes.Add((Shape)child);
			return true;
		}
		/// <summary>
		/// Does nothing: a container has no painting of its own, and its output comes from its
		/// children through Draw.
		/// </summary>
		public override void Paint(IGraphicsEx graphics, ref RectangleF bounds, Brush brush, Pen pen, ShapePaintInfo info){}
		public override void Draw(IGraphicsEx graphics, ref RectangleF bounds, ref RectangleF arrange, float alpha, ShapePaintInfo info)
		{
			GraphicsPath graphicsPath = null;
			GraphicsRegion graphicsRegion = null;
			Matrix previousMatrix = null;
			Matrix matrix = null;
			// arrange is recorded even when the shape is hidden or has no children.
			m_arrange = arrange;
			if(Visible)
			{
				if(shapes != null && shapes.Count > 0)
				{
					// The render-transform origin is shifted by 0.5 on each axis before the matrix
					// is built. A null matrix means no transform is applied and the graphics
					// transform is left untouched.
					matrix = Transform.GetMatrix(m_matrixOperations, arrange, new PointF(m_renderTransformOrigin.X - 0.5f, m_renderTransformOrigin.Y - 0.5f));
					if(matrix != null)
					{
						previousMatrix = graphics.Transform;
						if(previousMatrix != null)
						{
							// Appending the current transform nests this shape's transform inside
							// the parent's. The final translation then moves the result to
							// arrange's top-left.
							matrix.Multiply(previousMatrix, MatrixOrder.Append);
						}
						matrix.Translate(arrange.Left, arrange.Top, MatrixOrder.Append);
						graphics.Transform = matrix;
					}
					if(m_clip != null)
					{
						graphicsPath = m_clip;
						if(matrix != null)
						{
							// m_clip is cloned before transforming so the stored clip path stays
							// in local coordinates for later draws. The clone is disposed once the
							// region exists.
							graphicsPath = (GraphicsPath)graphicsPath.Clone();
							graphicsPath.Transform(matrix);
						}
						graphicsRegion = graphics.Clip;
						graphics.Clip = graphics.CreateRegion(graphicsPath);
						if(graphicsPath != m_clip)
						{
							graphicsPath.Dispose();
							graphicsPath = null;
						}
					}
					// Opacity multiplies down the tree. For example, a parent alpha of 0.5 and
					// this container's m_alpha of 0.8 give the children 0.4.
					this.PaintChildren(graphics, arrange, alpha * m_alpha, matrix != null, info);
					if(m_clip != null)
					{
						// The region created above is disposed before the saved clip is put back.
						if(graphics.Clip != null)
						{
							graphics.Clip.Dispose();
						}
						graphics.Clip = graphicsRegion;
					}
					if(matrix != null)
					{
						// Restoring the saved transform, which may be null, removes this
						// container's matrix before later shapes are drawn.
						graphics.Transform = previousMatrix;
					}
				}
			}
		}
		public override GraphicsPath GetPath(IGraphicsEx graphics, ref RectangleF bounds, ref RectangleF arrange)
		{
			GraphicsPath path = null;
			Matrix previousMatrix = null;
			Matrix matrix = null;
			m_arrange = arrange;
			if(Visible)
			{
				if(shapes != null && shapes.Count > 0)
				{
					previousMatrix = null;
					Transform matrixOperations = m_matrixOperations;
					matrix = Transform.GetMatrix(matrixOperations, arrange, new PointF(m_renderTransformOrigin.X - 0.5f, m_renderTransformOrigin.Y - 0.5f));
					if(matrix != null)
					{
						previousMatrix = graphics.Transform;
						if(previousMatrix != null)
						{
							matrix.Multiply(previousMatrix, MatrixOrder.Append);
						}
						matrix.Translate(arrange.Left, arrange.Top, MatrixOrder.Append);
						graphics.Transform = matrix;
					}
					// Base CreateClipPath returns null, so GetPath yields null unless a subclass
					// overrides it. The transform is restored before returning.
					path = this.CreateClipPath(graphics, arrange, matrix != null);
					if(matrix != null)
					{
						graphics.Transform = previousMatrix;
					}
					return path;
				}
			}
			// A hidden or childless container has no path.
			return null;
		}
		public override object FindChild(string name)
		{
			// Depth-first search: this container is checked first, then each child in order, and
			// the first non-null hit is returned.
			if(m_name == name)
			{
				return this;
			}
			if(shapes != null)
			{
				object obj = null;
				using(IEnumerator<Shape> enumerator = shapes.GetEnumerator())
				{
					while(enumerator.MoveNext())
					{
						obj = enumerator.Current.FindChild(name);
						if(obj != null)
						{
							return obj;
						}
					}
				}
				return null;
			}
			return null;
		}
		public virtual GraphicsPath CreateClipPath(IGraphicsEx graphics, RectangleF bounds, bool transformed)
		{
			return null;
		}
		public override void Dispose(bool disposing)
		{
			// Children are disposed with the same flag, but the list is emptied only when
			// disposing is true.
			base.Dispose(disposing);
			foreach (Shape shape in shapes)
			{
				shape.Dispose(disposing);
			}
			if (disposing)
			{
				shapes.Clear();
			}
		}
	}
}
