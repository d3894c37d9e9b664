/*
 * Produces radial rendering systems that all share one border. Without an outer border the
 * physical box is the 2x2 square centered on the origin; with one, it is a box of the inner border
 * size centered on the origin. The initial transform either follows the border image's centering
 * or scales by half the smaller pixel dimension and centers.
 */
using System.Drawing;
using SysaVo.WinForms;
using System.Drawing.Drawing2D;
using DravoTec.WinForms.Gauge.Customization;
using System.Diagnostics;
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge
{
	internal class RadialRenderingSystemFactory: IRenderingSystemFactory
	{
		private IRenderingBorder m_border;

		public RadialRenderingSystemFactory( IRenderingBorder border )
		{
			Debug.Assert( border != null );
			m_border = border;
		}

		#region IRenderingSystemFactory Members

		public IRenderingSystem CreateRenderingSystem( ISizeLink contextSize )
		{
			return new RadialRenderingSystem( contextSize, m_border );
		}

		#endregion

		private class RadialRenderingSystem: BaseRenderingSystem
		{
			public RadialRenderingSystem( ISizeLink contextSize, IRenderingBorder border ): base ( contextSize, border )
			{
			}

			public override RectangleF PhysicalBoundingBox
			{
				get
				{
					if ( Border.OuterBorder == null)
						return s_systemPhysicalRect;
					return CreateCenteredRect( this.Border.InnerBorderSize, SizeF.Empty);
				}
			}

			/// <summary>
			/// Shared by every instance; RectangleF is a value type, so callers receive copies.
			/// </summary>
			private static RectangleF s_systemPhysicalRect = new RectangleF( new PointF( -1, -1 ), new SizeF( 2, 2 ) );
		
			public override Matrix CreateInitialTransform( Size size )
			{
				Matrix m = CreateBaseInitialTransform( size );
			
				if ( this.Border.BorderVisible )
				{
					// The cast requires the border metadata to be a MetaDataRadialBorder whenever
					// the border is visible.
					MetaDataRadialBorder border = (MetaDataRadialBorder) this.Border.MetaData;
					using ( ImageLeafDimension info = new ImageLeafDimension( this.Border.Cache[ border.Image ] ) )
					{
						ImageLeafCenterer centerer = new ImageLeafCenterer( info, size );
						using ( Matrix m2 = centerer.CreateTransform() )
						{
							m.Multiply( m2 );
						}
					}
				}
				else
				{
					if ( size.Width > size.Height )
					{
						// Scales and centers a radius-1 circle in the wider-than-tall case. For
						// 400x200, the scale is 100 and the prepended translate (2,-1) becomes
						// (200,-100). The base inversion then puts the center at (200,100) pixels
						// with radius 100.
						float scale = (float) size.Height / 2.0f;
						m.Scale( scale, scale );
						m.Translate( (float) size.Width / (float) size.Height, -1 );
					}
					else
					{
						float scale = (float) size.Width / 2.0f;
						m.Scale( scale, scale );
						m.Translate( 1, -(float) size.Height / (float) size.Width );
					}
				}
				return m;
			}
		}
	}
}
