/*
 * Keeps one inner rendering system, built by a factory for the current rendering context, and
 * forwards every coordinate and bounding-box query to it. It listens to the context's Resize event
 * and re-raises it only when the size actually differs from the last one it recorded. Assigning a
 * new RenderingContext moves the subscription, rebuilds the inner system, and raises Resize if the
 * new context is already initialized. InitializeGraphics sets the smoothing flags from the
 * antialiasing modes and prepends the inner system's initial transform.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using SysaVo.WinForms.Internal;
using SysaVo.WinForms;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge
{
	//the class which maintains the RenderingSystem in synch with the gauge's RenderingContext
	internal class ContextRenderingSystem: IRenderingSystem, IRenderingSystemFactory
	{
		public event EventHandler Resize;

		private IRenderingContext m_currentContext;
		
		private Size m_lastSavedSize;
		private IRenderingSystem m_innerSystem;
		private IRenderingSystemFactory m_factory;
		/// <summary>
		/// May be null, in which case Antialiasing reports All.
		/// </summary>
		private readonly IHasAntialiasing m_antialiasing;


		public ContextRenderingSystem( IRenderingSystemFactory factory, IRenderingContext initialContext ):this(factory, initialContext, null, null)
		{
		}

		public ContextRenderingSystem( IRenderingSystemFactory factory, IRenderingContext initialContext, EldevexLicense license, IHasAntialiasing antialising )
		{
			m_currentContext = initialContext;
			m_factory = factory;
			m_antialiasing = antialising;
			// Subscribed before the inner system exists, so it must be removed again when the
			// context is swapped.
			m_currentContext.Resize += new EventHandler( renderingContext_Resize );

			ResetInnerRenderingSystem();
		}

		public void Dispose()
		{
			if( m_innerSystem != null )
			{
				m_innerSystem.Dispose();
			}
		}

		public IRenderingSystem CreateRenderingSystem( ISizeLink contextSize )
		{
			return m_factory.CreateRenderingSystem( contextSize );
		}

		private void ResetInnerRenderingSystem()
		{
			if ( m_innerSystem != null )
			{
				m_innerSystem.Dispose();
			}

			// The context itself is the ISizeLink, so the inner system always reads the context's
			// live size.
			m_innerSystem = m_factory.CreateRenderingSystem( this.RenderingContext );
		}

		public IRenderingContext RenderingContext
		{
			get
			{
				return m_currentContext;
			}
			set
			{
				// A new delegate for the same handler compares equal, so this removes the earlier
				// subscription from the old context.
				m_currentContext.Resize -= new EventHandler( renderingContext_Resize );
				m_currentContext = value;
				m_currentContext.Resize += new EventHandler( renderingContext_Resize );

				ResetInnerRenderingSystem();

				// A context that is not yet initialized gets no Resize here; its own Resize event
				// triggers one later.
				if ( m_currentContext.IsInitialized)
					OnResize( EventArgs.Empty );
			}
		}

		public AntialiasingModes Antialiasing
		{
			get
			{
				if (m_antialiasing == null)
					return AntialiasingModes.All;

				return m_antialiasing.Antialiasing;
			}
		}

		private void OnResize( EventArgs e ) 
		{
			// Raises Resize when no size has been recorded yet or the size has changed. Repeated
			// notifications with the same non-empty size are swallowed, while an empty size raises
			// Resize every time.
			if ( m_lastSavedSize == Size.Empty || this.RenderingContext.Size != m_lastSavedSize )
			{
				if ( Resize != null )
				{
					Resize( this, e );
				}
			}

			// Recorded even when no handler is attached, so later comparisons use the latest size.
			m_lastSavedSize = this.RenderingContext.Size;
		}		 

		private void renderingContext_Resize( object sender, EventArgs e )
		{
			OnResize(e);
		}

		public void InitializeGraphics( IGraphicsEx g )
		{
			SmoothFlags graphicsAntialiasing =  0;
			// Each mode bit picks between two settings: best or low quality for graphics, always
			// or never for text.
			if ( ( this.Antialiasing & AntialiasingModes.Graphic ) == AntialiasingModes.Graphic )
			{
				graphicsAntialiasing |= SmoothFlags.GraphicAntialiasBestQuality;
			}
			else
			{
				graphicsAntialiasing |= SmoothFlags.GraphicAntialiasLowQuality;
			}

			if ( ( this.Antialiasing & AntialiasingModes.Text ) == AntialiasingModes.Text )
			{
				graphicsAntialiasing |= SmoothFlags.TextAntialiasAlways;
			}
			else
			{
				graphicsAntialiasing |= SmoothFlags.TextAntialiasNever;
			}
				

			g.Smooth = graphicsAntialiasing;

			// Prepend applies the initial transform to drawing coordinates before any transform
			// already on g. The matrix is disposed once it has been multiplied in.
			using ( Matrix matrix = CreateInitialTransform() )
				g.MultiplyTransform( matrix, MatrixOrder.Prepend );
		}

		public float ThicknessAliasingEdges 
		{
			get 
			{
				return 0.03f;
			}		
		}

		public IRenderingBorder Border
		{
			get
			{
				return m_innerSystem.Border;
			}
		}

		public bool IsContextSizeEmpty
		{
			get
			{
				Size size = this.ContextSize;
				// True when either dimension is zero, not only when both are.
				return (size.Width == 0 || size.Height == 0);
			}
		}

		public Size ContextSize
		{
			get
			{
				return m_innerSystem.ContextSize;
			}
		}

		public PointF ToSystemPoint( PointF userPt )
		{
			return m_innerSystem.ToSystemPoint( userPt );
		}

		public PointF ToUserPoint( PointF systemPt )
		{
			return m_innerSystem.ToUserPoint( systemPt );
		}

		public float ToSystemHeight( float userHeight )
		{
			return m_innerSystem.ToSystemHeight( userHeight );
		}

		public float ToSystemWidth( float userWidth )
		{
			return m_innerSystem.ToSystemWidth( userWidth );
		}

		public SizeF ToSystemSize( SizeF userSize )
		{
			return m_innerSystem.ToSystemSize( userSize );
		}

		public float ToUserHeight( float systemHeight )
		{
			return m_innerSystem.ToUserHeight( systemHeight );
		}

		public float ToUserWidth( float systemWidth )
		{
			return m_innerSystem.ToUserWidth( systemWidth );
		}

		public SizeF ToUserSize( SizeF systemSize )
		{
			return m_innerSystem.ToUserSize( systemSize );
		}

		public RectangleF PhysicalBoundingBox
		{
			get
			{
				return m_innerSystem.PhysicalBoundingBox;
			}
		}

		public RectangleF	BorderBoundingBox
		{
			get
			{
				return m_innerSystem.BorderBoundingBox;
			}
		}

		public RectangleF UserBoundingBox
		{
			get
			{
				return m_innerSystem.UserBoundingBox;
			}
		}

		public Matrix CreateInitialTransform()
		{
			return m_innerSystem.CreateInitialTransform();
		}

		public PointF UserCenter
		{
			get
			{
				return m_innerSystem.UserCenter;
			}
		}

		public Customization.Orientation Orientation
		{
			get
			{
				return m_innerSystem.Orientation;
			}
		}

		public float FontFactorSize
		{
			get
			{
				return m_innerSystem.FontFactorSize;
			}
		}
	}
}
