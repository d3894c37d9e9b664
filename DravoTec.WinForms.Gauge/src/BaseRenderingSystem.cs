/*
 * Maps between a user coordinate space and the system (pixel) space of a rendering context whose
 * size is read live from an ISizeLink. A user-to-system matrix and its inverse are built lazily,
 * cached with the context size they were built for, and rebuilt on the first access after that
 * size changes. Point, width, height and size conversions all go through these two matrices.
 * Subclasses reshape the mapping by overriding the bounding boxes, user center and Y-axis flags,
 * and they supply CreateInitialTransform for setting up a Graphics. Dispose releases both
 * matrices.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using DravoTec.WinForms.Gauge.Customization;
using SysaVo.WinForms;

namespace DravoTec.WinForms.Gauge
{
	internal abstract class BaseRenderingSystem : IRenderingSystem
	{
		private ISizeLink m_contextSize;
		private IRenderingBorder m_border;

		private Matrix m_userToSystemTransform;
		private Matrix m_systemToUserTransform;

		/// <summary>
		/// Context size at the time the cached matrices were built; a different current size marks
		/// them stale.
		/// </summary>
		private Size m_contextSizeBasedOnTransform;

		protected BaseRenderingSystem( ISizeLink contextSize, IRenderingBorder border)
		{
			m_contextSize = contextSize;
			m_border = border;
		}

		public IRenderingBorder Border
		{
			get
			{
				return m_border;
			}
		}

		public void Dispose()
		{
			DisposeTransforms();
		}

		public Size ContextSize
		{
			get
			{
				return m_contextSize.Size;
			}
		}


		private bool AreTransformsUpToDate()
		{
			// Only the forward matrix is checked because ResetTransforms always builds both
			// together and DisposeTransforms always clears both together.
			return ( m_userToSystemTransform != null ) && ( this.ContextSize == m_contextSizeBasedOnTransform );
		}

		public Matrix UserToSystemTransform
		{
			get
			{
				if ( AreTransformsUpToDate() == false )
				{
					ResetTransforms();
				}
				return m_userToSystemTransform;
			}
		}

		public Matrix SystemToUserTransform
		{
			get
			{
				if ( AreTransformsUpToDate() == false )
				{
					ResetTransforms();
				}

				return m_systemToUserTransform;
			}
		}

		private void DisposeTransforms() 
		{
			if( m_userToSystemTransform != null )
			{
				m_userToSystemTransform.Dispose();
				m_userToSystemTransform = null;
			}
			if( m_systemToUserTransform != null )
			{
				m_systemToUserTransform.Dispose();
				m_systemToUserTransform = null;
			}
		}

		private void ResetTransforms()
		{
			DisposeTransforms();

			if ( IsUserYAxisDownward )
			{
				// A downward user Y axis starts from the inverted matrix; otherwise the chain
				// starts from identity.
				m_userToSystemTransform = ShareUtils.CreateInvertedMatrix();
			}
			else
			{
				m_userToSystemTransform = new Matrix();
				m_userToSystemTransform.Reset();
			}

			SizeF userBoundingBoxSize = this.UserBoundingBox.Size;
			// Uniform factor from physical to user units, taken from widths only. For example, a
			// user box 2 wide over a physical box 400 wide gives 0.005.
			float scale = userBoundingBoxSize.Width / this.PhysicalBoundingBox.Size.Width;

			
			m_userToSystemTransform.Scale( scale, scale );
			if ( this.IsUserYAxisProportionate )
			{
				// Applied after the uniform scale, this stretches Y by the user box's height/width
				// ratio.
				m_userToSystemTransform.Scale( 1, this.UserBoundingBox.Size.Height / this.UserBoundingBox.Size.Width );
			}

			// Append puts the translation after the scaling, so the user origin lands on
			// UserCenter.
			m_userToSystemTransform.Translate( this.UserCenter.X, this.UserCenter.Y, MatrixOrder.Append );

			// The inverse is derived from a clone, so both directions always describe the same
			// mapping.
			m_systemToUserTransform = m_userToSystemTransform.Clone();
			m_systemToUserTransform.Invert();

			m_contextSizeBasedOnTransform = ContextSize;
		}

		public abstract Matrix CreateInitialTransform( Size size );

		public PointF ToSystemPoint( PointF userPt )
		{
			PointF[] pts = new PointF[]{ userPt };
			UserToSystemTransform.TransformPoints( pts );
			return pts[0];
		}

		public PointF ToUserPoint( PointF systemPt )
		{
			PointF[] pts = new PointF[]{systemPt};
			SystemToUserTransform.TransformPoints( pts );
			return pts[0];
		}

		public float ToSystemHeight( float userHeight )
		{

			PointF p0 = ToSystemPoint( PointF.Empty );
			// Taking the distance from the transformed origin leaves out the translation, and
			// Math.Abs keeps the result non-negative when the Y axis is inverted.
			return Math.Abs( ToSystemPoint( new PointF( 0, userHeight ) ).Y - p0.Y );
		}

		public float ToSystemWidth( float userWidth )
		{
			PointF p0 = ToSystemPoint( PointF.Empty );
			return Math.Abs( ToSystemPoint( new PointF( userWidth, 0 ) ).X - p0.X );
		}

		public SizeF ToSystemSize( SizeF userSize )
		{
			return new SizeF( ToSystemWidth( userSize.Width ), ToSystemHeight( userSize.Height ) );
		}

		public float ToUserHeight( float systemHeight )
		{
			PointF p0 = ToUserPoint( PointF.Empty );
			return Math.Abs( ToUserPoint( new PointF( 0, systemHeight ) ).Y - p0.Y );
		}

		public float ToUserWidth( float systemWidth )
		{
			PointF p0 = ToUserPoint( PointF.Empty );
			return Math.Abs( ToUserPoint( new PointF( systemWidth, 0 ) ).X - p0.X );
		}

		public SizeF ToUserSize( SizeF systemSize )
		{
			return new SizeF( ToUserWidth( systemSize.Width ), ToUserHeight( systemSize.Height ) );
		}

		public virtual RectangleF PhysicalBoundingBox
		{
			get
			{
				return new RectangleF( PointF.Empty, this.ContextSize );
			}
		}

		public virtual RectangleF BorderBoundingBox
		{
			get
			{
				return PhysicalBoundingBox;
			}
		}

		public virtual RectangleF UserBoundingBox
		{
			get
			{
				return PhysicalBoundingBox;
			}
		}

		/// <summary>
		/// Uses the context's current size, so repeated calls can return different matrices after a
		/// resize.
		/// </summary>
		public Matrix CreateInitialTransform()
		{
			return CreateInitialTransform( this.ContextSize );
		}

		public virtual PointF UserCenter
		{
			get
			{
				return PointF.Empty;
			}
		}

		public virtual Orientation Orientation
		{
			get
			{
				return DravoTec.WinForms.Gauge.Customization.Orientation.Horizontal;
			}
		}

		public virtual bool IsUserYAxisDownward
		{
			get
			{
				return false;
			}
		}

		public virtual bool IsUserYAxisProportionate
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Builds a rectangle centered on the origin, shrunk by clippingEdge on every side. For
		/// example, size 10x6 with edge 1x1 gives (-4,-2) 8x4. It returns Empty when the edge meets
		/// or exceeds the size on either axis.
		/// </summary>
		protected static RectangleF CreateCenteredRect( SizeF size, SizeF clippingEdge )
		{
			if ( clippingEdge.Width >= size.Width || clippingEdge.Height >= size.Height )
			{
				return RectangleF.Empty;
			}
			return new RectangleF( new PointF( -size.Width / 2 + clippingEdge.Width, -size.Height / 2 + clippingEdge.Height ), new SizeF( size.Width - 2 * clippingEdge.Width, size.Height - 2 * clippingEdge.Height ) );
		}


		public virtual float FontFactorSize
		{
			get
			{
				return 1;
			}
		}

		protected Matrix CreateBaseInitialTransform( Size size )
		{
			// Starts from the inverted matrix. When the border is visible and the width exceeds
			// the default margin, it shrinks the drawing about (w/2, -h/2) by (w - margin)/w. For
			// example, w = 200 with a 10-pixel margin gives 0.95.
			Matrix m = ShareUtils.CreateInvertedMatrix();

			if ( this.Border.BorderVisible )
			{
				float systemMargin = AssemblySettings.Current.DefaultMarginInPixel;
				float borderWidth = size.Width;
				if ( borderWidth > AssemblySettings.Current.DefaultMarginInPixel )
				{
					PointF origin = new PointF( size.Width / 2.0f, -size.Height / 2.0f );
					m.Translate( origin.X, origin.Y );

					float scale = ( borderWidth - systemMargin ) / borderWidth;
					m.Scale( scale, scale );
					m.Translate( -origin.X, -origin.Y );
				}
			}

			return m;
		}
		
	}
}
