/*
 * Scales a single child shape from its own coordinate space into the target rectangle. The source
 * space is the parsed ViewWidth and ViewHeight, or the child's own bounds when no view width is
 * set, widened by the child's margins. Draw saves the current transform, translates and scales so
 * that this space fills pc, draws the child in source coordinates and then restores the transform.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace SysaVo.WinForms.Internal.Vector
{
	internal class Viewbox : Shape
	{
		private Shape m_shape;
		private SizeF m_viewboxSize;

		public Viewbox() : base(Flags.None)
		{
		}

		public override bool AddChild(object value)
		{
			this.m_shape=(Shape)value;
			return(true);
		}

		public override bool ParseValue(string name,string value)
		{
			switch(name)
			{
				case "ViewWidth":
				case "VW":
				{
					this.m_viewboxSize.Width=VectorUtils.ParseFloat(value);
					return(true);
				}

				case "ViewHeight":
				case "VH":
				{
					this.m_viewboxSize.Height=VectorUtils.ParseFloat(value);
					return(true);
				}
			}
			return(base.ParseValue(name,value));
		}

		public override void Draw(IGraphicsEx gx,ref RectangleF rc,ref RectangleF pc,float opacity,ShapePaintInfo paintInfo)
		{
			if(this.m_shape!=null)
			{
				RectangleF testRc;
				// Only the width decides whether the view size is used.
				if(this.m_viewboxSize.Width!=0f)
				{
					testRc=new RectangleF(0f,0f,this.m_viewboxSize.Width,this.m_viewboxSize.Height);
				}
				else
				{
					testRc=this.m_shape.Bounds(ref pc);
				}

				RectangleF brc=testRc;

				RectangleF margins=this.m_shape.m_margins;
				brc.Width+=margins.X+margins.Width;
				brc.Height+=margins.Y+margins.Height;

				Matrix transform=gx.Transform;

				// Each axis is scaled separately, so the aspect ratio is not kept: a 100x50 view
				// in a 200x200 area gives factors 2 and 4.
				float xfactor=pc.Width/brc.Width;
				float yfactor=pc.Height/brc.Height;

				if(margins.X!=0f
				||margins.Y!=0f)
				{
					// The margin shift is appended, so it acts after scaling and is measured in
					// target units.
					gx.TranslateTransform(margins.X*xfactor,margins.Y*yfactor,MatrixOrder.Append);
				}

				// Prepending makes the child's coordinates scale first and then move to pc's
				// corner.
				gx.TranslateTransform(pc.Left,pc.Top,MatrixOrder.Prepend);
				gx.ScaleTransform(xfactor,yfactor,MatrixOrder.Prepend);

				RectangleF innerRc=brc;
				this.m_shape.Draw(gx,ref innerRc,ref innerRc,opacity,paintInfo);

				gx.Transform=transform;
			}
		}
	}
}
