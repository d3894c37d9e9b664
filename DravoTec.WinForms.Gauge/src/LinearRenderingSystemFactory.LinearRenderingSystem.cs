/*
 * Maps a horizontal or vertical linear gauge into a user coordinate system whose long axis is one
 * unit long. PhysicalBoundingBox is the base value: it comes either from the control's aspect
 * ratio or from the border's inner size. BorderBoundingBox and UserBoundingBox both recompute it,
 * then call ComputeThickness to size the band across the long axis. CreateInitialTransform scales
 * device pixels so that unit length fills the control's long side. For vertical gauges it also
 * rotates by 90 degrees, so the same horizontal layout is reused.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using DravoTec.WinForms.Gauge.Customization;

namespace DravoTec.WinForms.Gauge
{
	partial class LinearRenderingSystemFactory
	{
		private class LinearRenderingSystem : BaseRenderingSystem
		{
			/// <summary>
			/// Length of the long axis in user units. CreateInitialTransform divides the control's
			/// long side by it, so this length fills the control.
			/// </summary>
			const float c_systemPhysicalWidth=1;

			Orientation m_orientation;

			public LinearRenderingSystem(Orientation orientation, ISizeLink contextSize, IRenderingBorder border) : base(contextSize, border)
			{
				m_orientation=orientation;
			}

			public override bool IsUserYAxisDownward
			{
				get {return true;}
			}

			public override bool IsUserYAxisProportionate
			{
				get {return true;}
			}

			public override PointF UserCenter
			{
				get
				{
					RectangleF userBoundingBox=UserBoundingBox;
					return new PointF(userBoundingBox.X, -userBoundingBox.Top);
				}
			}

			public override Orientation Orientation
			{
				get {return m_orientation;}
			}

			public override RectangleF PhysicalBoundingBox
			{
				get
				{
					float physicalWidth;
					float physicalHeight;
					if (Border.OuterBorder == null) {
						float aspectRatio;
						if(Orientation==Orientation.Vertical) {
							// The ratio is always long side over short side. For a vertical
							// 100x400 control it is 400/100=4, which gives a 1 by 0.25 box.
							aspectRatio=(float) ContextSize.Height/(float) ContextSize.Width;
						}
						else {
							aspectRatio=(float) ContextSize.Width/(float) ContextSize.Height;
						}
						physicalWidth=c_systemPhysicalWidth;
						physicalHeight=c_systemPhysicalWidth/aspectRatio;
					}
					else {
						SizeF size = Border.InnerBorderSize;
						physicalWidth = size.Width;
						physicalHeight = size.Height;
						// When the outer border is oriented differently from this system, width
						// and height are swapped so width stays the long axis.
						if(Border.OuterBorder.Orientation!=Orientation) {
							ShareUtils.Swap(ref physicalWidth, ref physicalHeight);
						}
					}

					return CreateCenteredRect(new SizeF(physicalWidth, physicalHeight), SizeF.Empty);
				}
			}

			private float ComputeThickness()
			{
				RectangleF physicalBoundingBox=PhysicalBoundingBox;
				// Without a visible border the band is the full physical height. Otherwise the
				// border metadata limits it; that metadata must cast to MetaDataComposite.
				return Border.BorderVisible ? LinearRenderingSystemFactory.ComputeThickness(physicalBoundingBox, (MetaDataComposite) Border.MetaData) : physicalBoundingBox.Height;
			}

			public override RectangleF BorderBoundingBox
			{
				get
				{
					RectangleF physicalBoundingBox=PhysicalBoundingBox;
					float thickness=ComputeThickness();
					// The band spans the full length and is centred on y=0. For example, a
					// thickness of 0.2 puts its top at -0.1.
					return new RectangleF(new PointF(physicalBoundingBox.X, -thickness/2), 
										  new SizeF(physicalBoundingBox.Width, thickness));
				}
			}

			public override RectangleF UserBoundingBox
			{
				get
				{
					RectangleF physicalBoundingBox=PhysicalBoundingBox;

					if(!Border.BorderVisible) {
						return CreateCenteredRect(physicalBoundingBox.Size, SizeF.Empty);
					}

					DravoTec.WinForms.Gauge.Customization.MetaDataLinearBorder metaData = (DravoTec.WinForms.Gauge.Customization.MetaDataLinearBorder) Border.MetaData;
					// The cached image of the border's centre piece. Its aspect ratio sets how
					// wide the user area is.
					Tree.CachedImage image = Border.Cache[metaData.Center];

					float thickness = ComputeThickness();
					SizeF externalSize = new SizeF(physicalBoundingBox.Width, thickness);

					SizeF internalSize;
					SizeF imageSize = image.Size;
					// Width is the centre image's aspect ratio times thickness times the
					// clipping-edge width factor. For example, a 40x20 image, thickness 0.2 and
					// factor 0.5 give 2*0.2*0.5=0.2. Height is thickness times the clipping-edge
					// height factor.
					internalSize = new SizeF(imageSize.Width / image.Size.Height * thickness * metaData.UserClippingEdge.Width,
					                         thickness * metaData.UserClippingEdge.Height);

					return CreateCenteredRect(externalSize, internalSize);
				}
			}

			public override Matrix CreateInitialTransform(Size size)
			{
				Matrix matrix=CreateBaseInitialTransform(size);

				// Puts the user origin at the centre of the control before scaling.
				matrix.Translate(size.Width / 2f, -size.Height / 2f);

				if(Orientation==Orientation.Vertical) {
					// Vertical controls use their height as the long side. A 400-pixel-tall
					// control maps one unit to 400 pixels, and the rotation turns the horizontal
					// layout upright.
					float scale=size.Height / c_systemPhysicalWidth;
					matrix.Scale(scale, scale);
					matrix.Rotate(90f);
				}
				else {
					float scale=size.Width / c_systemPhysicalWidth;
					matrix.Scale(scale, scale);
				}
				return matrix;
			}

			public override float FontFactorSize
			{
				get
				{
					// Font size follows the user area's thickness, scaled by the assembly-wide
					// linear factor.
					return AssemblySettings.Current.LinearFontFactorSize*UserBoundingBox.Height;
				}
			}
		}
	}
}
