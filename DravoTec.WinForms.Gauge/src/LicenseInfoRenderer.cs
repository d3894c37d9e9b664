/*
 * Chooses, from the gauge's license state, between drawing an error message, a nag overlay or
 * nothing, and reports whether normal drawing should go on. GetRenderer runs again on every
 * ContinuationStatus read and every Render call, creating a fresh renderer object each time. The
 * nag renderer redraws the gauge with nagging suspended, dims it, and places a logo through its
 * own graphical tree. The error renderer centers a formatted message over the gauge. The message
 * renderer picks the largest font from a fixed list that fits a strip below the gauge.
 */
using System;
using System.Drawing;
using SysaVo.WinForms;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge
{
	internal class LicenseInfoRenderer
	{
		private readonly BaseGauge m_gauge;

		public LicenseInfoRenderer( BaseGauge gauge )
		{
			m_gauge = gauge;
		}

		public LicenseContinuationStatus ContinuationStatus
		{
			get
			{
				LicenseContinuationStatus continuationStatus;
				GetRenderer( out continuationStatus );
				return continuationStatus;
			}
		}

		public void Render( IGraphicsEx g )
		{
			LicenseContinuationStatus continuationStatus;
			BaseLicenseRenderer licenseRenderer = GetRenderer( out continuationStatus );
			if ( licenseRenderer != null )
			{
				// Nothing is drawn for an empty actual size. Save and Restore keep the renderer's
				// graphics changes from leaking into later drawing.
				if ( m_gauge.RenderingSystem.RenderingContext.ActualSize.IsEmpty == false)
				{
					object stateSave = g.Save();
					licenseRenderer.Draw( g );
					g.Restore( stateSave );
				}
			}
		}

		private BaseLicenseRenderer GetRenderer( out LicenseContinuationStatus continuationStatus )
		{
			// Drawing continues only when there is no error flag and no local nagging. A nonzero
			// error flag takes precedence over nagging.
			continuationStatus = LicenseContinuationStatus.StopDrawing;
			BaseLicenseRenderer licenseRenderer = null;
			if ( (int) m_gauge.License.ErrorFlags != 0 )
			{
				licenseRenderer = new InvalidLicenseRenderer( m_gauge );
				continuationStatus = LicenseContinuationStatus.StopDrawing;
			}
			else if ( m_gauge.License.IsLocalNagging() )
			{
				licenseRenderer = new NagRenderer( m_gauge );
				continuationStatus = LicenseContinuationStatus.StopDrawing;
			}
			else
			{
				continuationStatus = LicenseContinuationStatus.ContinueDrawing;
			}
			return licenseRenderer;
		}

		private abstract class BaseLicenseRenderer
		{
			protected readonly BaseGauge m_gauge;
			
			public abstract void Draw( IGraphicsEx g );

			protected BaseLicenseRenderer( BaseGauge gauge )
			{
				m_gauge = gauge;
			}

			protected Color FontColor
			{
				get
				{
					HSBColor baseColorHSB = HSBColor.FromColor( m_gauge.BackColor );
					// Brightness below 60% of 255 (about 153) is treated as a dark background.
					if ( baseColorHSB.B < 255 * 0.6f ) //light font on dark back
						return Color.White;
					else //dark font on bright back
						return Color.Black;
				}
			}
		}

		private class NagRenderer: BaseLicenseRenderer
		{
			private readonly GraphicalNode m_rootNode;
			private readonly GraphicalTree m_tree;
			/// <summary>
			/// Assigned only while Draw runs; the Update handler reads it to build the logo leaf.
			/// </summary>
			private CachedImage m_nonCompositeImage;
  
			public NagRenderer( BaseGauge gauge ) : base( gauge )
			{
				m_rootNode = new GraphicalNode();
				m_rootNode.Update += new UpdateEventHandler( rootNode_Update );
	
				IRenderingSystemFactory factory = new DefaultRenderingSystemFactory();
				// The default rendering system makes one unit equal the widget width, so the sizes
				// and offsets below are fractions of the width.
				ContextRenderingSystem contextRenderingSystem = new ContextRenderingSystem( factory, m_gauge.RenderingSystem.RenderingContext );
				
				m_tree = new GraphicalTree( contextRenderingSystem, m_rootNode );
	
				GraphicalLayerRootNode licensingNagLayer = new GraphicalLayerRootNode( GaugeLayerType.Background );
				licensingNagLayer.Add( m_rootNode );
				m_tree.GaugeLayers.Add( licensingNagLayer );
			}

			private void rootNode_Update( object sender, UpdateEventArgs e )
			{
				SizeF actualWidgetSize = (SizeF)m_gauge.RenderingSystem.ContextSize;

				ImageLeaf imageLeaf = new ImageLeaf( m_gauge, new DravoTec.WinForms.Gauge.Primitives.ColorState( Color.Red ), m_nonCompositeImage);
				
				// Compares aspect ratios. For a 400x100 widget (ratio 0.25) and an image with
				// height/width 0.5, the image is taller, so Size = 0.5 × 0.25 × 2 = 0.25;
				// otherwise Size is 0.5.
				if ( imageLeaf.Dimension.RelativeHeight / imageLeaf.Dimension.RelativeWidth > actualWidgetSize.Height / actualWidgetSize.Width )
				{
					imageLeaf.Size = 0.5f * ( actualWidgetSize.Height / actualWidgetSize.Width ) * ( imageLeaf.Dimension.RelativeWidth / imageLeaf.Dimension.RelativeHeight );
				}
				else
				{
					imageLeaf.Size = 0.5f;
				}

				GraphicalNode nagWrapperNode = new GraphicalNode();
				nagWrapperNode.Items.Add( imageLeaf );
				m_rootNode.Items.Add( nagWrapperNode );

				// Centers the wrapper in width units with Y negative downward. For 400x100 this is
				// (0.5, -0.125).
				nagWrapperNode.Offset = new PointF( 0.5f, -( actualWidgetSize.Height / actualWidgetSize.Width ) / 2.0f);
			}

			public override void Draw( IGraphicsEx g )
			{
				string nagLogoName = ( m_gauge is VerticalGauge ) ? "VerticalNagLogo" : "HorizontalNagLogo";
				// The cached logo is disposed when the using block ends, after the tree has drawn
				// it.
				using ( m_nonCompositeImage = m_gauge.Cache[nagLogoName] )
				{
					DrawBackground( g );
					m_tree.Update( g );
					m_tree.Draw( g );
				}
			}

			private void DrawBackground( IGraphicsEx g )
			{
				// Nagging is switched off only around the gauge's own Draw and switched back on
				// before the overlay is painted.
				m_gauge.License.StopLocalNagging();
				m_gauge.Draw( g );
				m_gauge.License.StartLocalNagging();

				// Alpha 100 of 255 lets the gauge show through a translucent wash of its back
				// color.
				using ( SolidBrush brush = new SolidBrush( Color.FromArgb( 100, m_gauge.BackColor ) ) )
					g.PaintRectangle( brush, null, 0, 0, m_gauge.RenderingSystem.RenderingContext.Size.Width, m_gauge.RenderingSystem.RenderingContext.Size.Height );
			}
		}

		private class InvalidLicenseRenderer: BaseLicenseRenderer
		{
			public InvalidLicenseRenderer( BaseGauge gauge ) : base( gauge )
			{
			}

			public override void Draw( IGraphicsEx g )
			{
				string text = ResourceStringProvider.Current.Format( "LicError", AssemblyInformationProvider.Current.Product, (int) m_gauge.License.ErrorFlags, AssemblyInformationProvider.Current.Company );

				using ( Font font = ShareUtils.CreateCaptionFont() )
				{
					using ( StringFormat format = new StringFormat() )
					{
						format.Alignment = StringAlignment.Center;
						format.LineAlignment = StringAlignment.Center;
						using ( Brush brush = new SolidBrush( FontColor ) )
						{
							// The message is centered both ways over the whole context size.
							g.DrawString( text, font, brush, new Rectangle( Point.Empty, m_gauge.RenderingSystem.ContextSize ), format );
						}
					}
				}
			}
		}

		private class LicenseMessageRenderer: BaseLicenseRenderer
		{
			public LicenseMessageRenderer( BaseGauge gauge ) : base( gauge )
			{
			}

			private int LicenseMessageHeight
			{
				get
				{
					// Clamped so the message strip never claims more than the actual height.
					return Math.Min(m_gauge.RenderingSystem.RenderingContext.LicensingMessageHeight, m_gauge.RenderingSystem.RenderingContext.ActualSize.Height);
				}
			}

			private float GetScaleRatio( IGraphicsEx g, float fontSize )
			{
				using ( Font font = ShareUtils.CreateCaptionFont( fontSize ) )
				{
					SizeF textSize = g.MeasureString( m_gauge.License.Message, font, 0, false );
					// Capped at 1, so 1 means the text fits both the strip height and the actual
					// width. For example, text 25 high in a 20-high strip gives 0.8.
					float scale = Math.Min( 1.0f, Math.Min( LicenseMessageHeight / textSize.Height, m_gauge.RenderingSystem.RenderingContext.ActualSize.Width / textSize.Width) );
					return scale;
				}
			}

			public override void Draw( IGraphicsEx g )
			{
				float[] fontSizes = new float[] { 10, 8, 6, 5, 4 };
				float fontSize = 0.0f;
				// Sizes are tried from largest to smallest and the first exact fit wins. If none
				// fits, the loop still settles on the last size, 4.
				for ( int i = 0; i < fontSizes.Length; i ++ )
				{
					float scaleRatio = GetScaleRatio( g , fontSizes[i]);
					if ( scaleRatio == 1.0f || ( i == fontSizes.Length - 1))
					{
						fontSize = fontSizes[i];
						break;
					}
				}
				// The strip starts at the bottom edge of the context size, so it lies below the
				// gauge area and is LicensingMessageHeight tall.
				RectangleF rect = new RectangleF( new PointF( 0, m_gauge.RenderingSystem.ContextSize.Height ),
					new SizeF( m_gauge.RenderingSystem.ContextSize.Width,
					m_gauge.RenderingSystem.RenderingContext.LicensingMessageHeight ) );
					
				using ( Font font = ShareUtils.CreateCaptionFont( fontSize) )
				{
					using ( StringFormat format = new StringFormat() )
					{
						format.LineAlignment = StringAlignment.Far;
						format.Alignment = StringAlignment.Center;
						format.FormatFlags |= StringFormatFlags.NoClip;
						// Because & binds tighter than |, this keeps the bits selected by
						// TextStyleMask and then adds TextAntialiasAlways.
						g.Smooth = g.Smooth & SmoothFlags.TextStyleMask | SmoothFlags.TextAntialiasAlways;
						using ( Brush brush = new SolidBrush( FontColor ) )
						{
							g.DrawString( m_gauge.License.Message.Trim(), font, brush, rect, format );
						}
					}
				}
			}
		}		
	}
}
