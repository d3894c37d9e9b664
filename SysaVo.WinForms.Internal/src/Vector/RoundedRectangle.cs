/*
 * Paints a rectangle shape that may have rounded corners and hosts at most one child shape laid
 * out inside it. Markup names such as Background, BorderBrush and BorderThickness are mapped onto
 * the base Fill, Stroke and StrokeThickness properties, while the corner settings are kept here.
 * Paint either fills and strokes the outline path built by GetPath or draws a plain rectangle. It
 * then shrinks the area by the stroke and the child's margin, sizes and aligns the child, and
 * hands it to the child's Draw. Measure, Dispose and FindChild also pass through to the child.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace SysaVo.WinForms.Internal.Vector
{
	internal sealed class RoundedRectangle : Shape
	{
		/// <summary>
		/// Per-corner sizes: X is top-left, Y top-right, Width bottom-right and Height bottom-left;
		/// each is the side of the square that bounds that corner's arc.
		/// </summary>
		private RectangleF m_cornerRadius;
		/// <summary>
		/// Corners are rounded only once a radius has been parsed or set and CornerDisable is
		/// false.
		/// </summary>
		private bool m_cornerRadiusSet;
		private Shape m_child;
		/// <summary>
		/// Caps each corner at this fraction of the shorter side, 0.2 unless CornerPercent is
		/// given.
		/// </summary>
		private float m_cornerFactor;
		private bool m_cornerDisable;

		public RoundedRectangle() : base(Flags.None)
		{
			this.m_cornerRadius=RectangleF.Empty;
			this.m_cornerFactor=0.2f;
		}

		public override bool ParseValue(string name,string value)
		{
			switch(name)
			{
				case "Background":return(base.ParseValue("Fill",value));
				case "BorderBrush":return(base.ParseValue("Stroke",value));
				case "BorderThickness":return(base.ParseValue("StrokeThickness",value));
				case "DashStyle":return(base.ParseValue("DashStyle",value));
				case "CR":
				case "CornerRadius":
				{
					this.m_cornerRadius=VectorUtils.ParseRectangleF(value);
					this.m_cornerRadiusSet=true;
					return(true);
				}

				case "CornerPercent":
				case "CP":
				{
					this.m_cornerFactor=VectorUtils.ParseFloat(value);
					return(true);
				}
			}
			return(base.ParseValue(name,value));
		}

		public override bool SetValue(string name,object value)
		{
			switch(name)
			{
				case "Background":return(base.SetValue("Fill",value));
				case "BorderBrush":return(base.SetValue("Stroke",value));
				case "BorderThickness":return(base.SetValue("StrokeThickness",value));
				case "CR":
				case "CornerRadius":
				{
					this.m_cornerRadius=(RectangleF)value;
					this.m_cornerRadiusSet=true;
					return(true);
				}

				case "CP":
				case "CornerPercent":
				{
					this.m_cornerFactor=(float)value;
					return(true);
				}

				case "CD":
				case "CornerDisable":
				{
					this.m_cornerDisable=(bool)value;
					return(true);
				}
			}
			return(base.SetValue(name,value));
		}

		public override bool AddChild(object value)
		{
			// A later child replaces the earlier one, and the cast throws for a value that is not
			// a Shape.
			this.m_child=(Shape)value;
			return(true);
		}

		public override void Paint(IGraphicsEx gx,ref RectangleF rc,Brush brush,Pen pen,ShapePaintInfo paintInfo)
		{
		#region rectangle dims

			float width=rc.Width;
			float height=rc.Height;

			// An empty or inverted area paints nothing, not even the child.
			if(height<=0f||width<=0f)
			{
				return;
			}
		#endregion rectangle dims

			float xoffset=rc.X;
			float yoffset=rc.Y;

			// With no graphics object nothing is drawn, but the child is still laid out and its
			// Draw still called.
			if(gx!=null)
			{
				if(this.m_cornerRadiusSet&&!this.m_cornerDisable)
				{
					GraphicsPath gpath=GetPath(gx,ref rc);
					gx.PaintPath(brush,pen,gpath);
					gpath.Dispose();
				}
				else
				{
				#region no round corners

					if(brush!=null)
					{
						if(pen==null)
						{
						#region fill rectangle

							// Smoothing is turned off only for a fill without a pen and is put
							// back afterwards.
							SmoothFlags mode=gx.Smooth;
							gx.Smooth=SmoothFlags.None;

							gx.PaintRectangle(brush,null,xoffset,yoffset,width,height);

							gx.Smooth=mode;
						#endregion fill rectangle
						}
						else if(height>1f&&width>1f)
						{
							// With both a brush and a pen, the rectangle is painted only when both
							// sides exceed 1.
							gx.PaintRectangle(brush,pen,xoffset,yoffset,width,height);
						}
					}

					if(pen!=null)
					{
						if(height==0f)
						{
							gx.DrawLine(pen,xoffset,yoffset,xoffset+width,yoffset);
						}
						else if(width==0f)
						{
							gx.DrawLine(pen,xoffset,yoffset,xoffset,yoffset+height);
						}
						else if(brush==null)
						{
							// A pen alone draws just the outline; with a brush as well, the
							// outline was already painted together with the fill.
							gx.PaintRectangle(null,pen,xoffset,yoffset,width,height);
						}
					}
				#endregion no round corners
				}
			}

		#region paint child
			if(this.m_child!=null)
			{
				RectangleF innerRc=rc;

				// The child area shrinks by the stroke thickness on every side, or by 1 when there
				// is no graphics object and no stroke is set.
				float inflateThickness=m_strokeThickness;
				if(gx==null&&inflateThickness==0f)
				{
					inflateThickness=1f;
				}

				innerRc.Inflate(-inflateThickness,-inflateThickness);
				innerRc=VectorUtils.ApplyMargin(innerRc,this.m_child.Margin);

				// The child's size is resolved against the area left after the margins: a 50%
				// width in a 200-wide area gives 100.
				SizeF size=this.m_child.m_size.ResolveSize(innerRc);

				// Only Center and Right (or Bottom) move the child, and any other alignment keeps
				// it at the left or top edge. For example, a 100-wide child centred in 200 shifts
				// right by 50.
				if(size.Width!=innerRc.Width)
				{
					switch(this.m_child.HorizontalAlignment)
					{
						case HorizontalAlignment.Center:
						{
							innerRc.X=innerRc.X+(innerRc.Width-size.Width)/2f;

							break;
						}

						case HorizontalAlignment.Right:
						{
							innerRc.X=innerRc.Right-size.Width;

							break;
						}
					}
				}

				if(size.Height!=innerRc.Height)
				{
					switch(this.m_child.VerticalAlignment)
					{
						case VerticalAlignment.Center:
						{
							innerRc.Y=innerRc.Y+(innerRc.Height-size.Height)/2f;

							break;
						}

						case VerticalAlignment.Bottom:
						{
							innerRc.Y=innerRc.Bottom-size.Height;

							break;
						}
					}
				}

			#region transform & paint

				innerRc.Width=size.Width;
				innerRc.Height=size.Height;

				// The child gets the outer rectangle and, separately, its own aligned and sized
				// rectangle.
				this.m_child.Draw(gx,ref rc,ref innerRc,1f,paintInfo);
			#endregion transform & paint
			}
		#endregion paint child
		}

		public override GraphicsPath GetPath(IGraphicsEx gx,ref RectangleF rc)
		{
			float xoffset=rc.X;
			float yoffset=rc.Y;
			float width=rc.Width;
			float height=rc.Height;

			GraphicsPath gpath=new GraphicsPath();

			if(this.m_cornerRadiusSet&&!this.m_cornerDisable)
			{
				RectangleF cornerRadius=this.m_cornerRadius;

				// Each corner is clamped to the shorter side times the factor: a 100x40 area with
				// factor 0.2 caps corners at 8, so a radius of 10 becomes 8.
				float factor=Math.Min(width*this.m_cornerFactor,height*this.m_cornerFactor);

				if(cornerRadius.X>factor)
				{
					cornerRadius.X=factor;
				}

				if(cornerRadius.Y>factor)
				{
					cornerRadius.Y=factor;
				}

				if(cornerRadius.Width>factor)
				{
					cornerRadius.Width=factor;
				}

				if(cornerRadius.Height>factor)
				{
					cornerRadius.Height=factor;
				}

				float right=xoffset+width;
				float bottom=yoffset+height;
				RectangleF arcRc=new RectangleF(xoffset,yoffset,cornerRadius.X,cornerRadius.X);
				// These mark where the top-right and bottom-right arcs begin, so the straight
				// edges stop short of the corners.
				float topRightX=right-cornerRadius.Y;
				float bottomRightY=bottom-cornerRadius.Width;

			#region top-left corner

				// A zero corner skips its arc, and the edges meet at the square corner.
				if(cornerRadius.X!=0f)
				{
					gpath.AddArc(arcRc,180f,90f);
				}

				gpath.AddLine(xoffset+cornerRadius.X,yoffset,topRightX,yoffset);
			#endregion top-left corner

			#region top-right corner

				if(cornerRadius.Y!=0f)
				{
					arcRc.X=topRightX;
					arcRc.Size=new SizeF(cornerRadius.Y,cornerRadius.Y);
					gpath.AddArc(arcRc,270f,90f);
				}

				gpath.AddLine(right,yoffset+cornerRadius.Y,right,bottomRightY);
				arcRc.X=right-cornerRadius.Width;
			#endregion top-right corner

			#region bottom-right corner

				if(cornerRadius.Width!=0f)
				{
					arcRc.Y=bottomRightY;
					arcRc.Size=new SizeF(cornerRadius.Width,cornerRadius.Width);
					gpath.AddArc(arcRc,0f,90f);
				}

				gpath.AddLine(arcRc.X,bottom,xoffset+cornerRadius.Height,bottom);
			#endregion bottom-right corner

			#region bottom-left corner

				if(cornerRadius.Height!=0f)
				{
					arcRc.X=xoffset;
					arcRc.Y=bottom-cornerRadius.Height;
					arcRc.Size=new SizeF(cornerRadius.Height,cornerRadius.Height);
					gpath.AddArc(arcRc,90f,90f);
				}
			#endregion bottom-left corner

				// Closing the figure adds the left edge, from the bottom-left arc back to the
				// starting corner.
				gpath.CloseFigure();
			}
			else
			{
				// Without rounding, the path is simply the plain rectangle.
				gpath.AddRectangle(rc);
			}

			return(gpath);
		}

		public override SizeF Measure(IGraphicsEx gx,SizeF size)
		{
			// Measure starts from the child's size, or empty without a child; it adds both stroke
			// sides, or 2 when there is no stroke, plus the margins.
			SizeF result=(this.m_child!=null)?this.m_child.Measure(gx,size):SizeF.Empty;

			float thickness=(m_strokeThickness*2f);
			if(thickness==0f)
			{
				thickness=2f;
			}

			result.Width+=thickness+m_margins.Left+m_margins.Width;
			result.Height+=thickness+m_margins.Top+m_margins.Height;
			return(result);
		}

		public override void Dispose(bool disposing)
		{
			// Disposing also reaches the child.
			base.Dispose(disposing);

			if(this.m_child!=null)
			{
				this.m_child.Dispose(disposing);
			}
		}

		public override object FindChild(string name)
		{
			// This shape's own name is checked first, then the search continues down through the
			// child; null comes back when neither matches.
			if(this.m_name==name)
			{
				return(this);
			}

			if(this.m_child==null)
			{
				return(null);
			}

			return(this.m_child.FindChild(name));
		}
	}
}
