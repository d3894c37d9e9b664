/*
 * Places a value marker and its optional text label on a gauge scale. MarkerBuilderParameters
 * carries the root node, marker leaf, text and value. MarkerBuilder adds the marker leaf under the
 * root node, then positions the root node by the scale coordinate of the value and the element's
 * Position. When a label is needed, it chooses RadialLabelBuilder or LinearLabelBuilder to create
 * a TextLeaf and adds that leaf to the same root node. Both builders read MarkerLeaf.Size, so the
 * marker must be sized before the text leaf is built.
 */
using System;
using System.Drawing;

using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.HitDetection;

namespace DravoTec.WinForms.Gauge.Labeling
{

	internal sealed class MarkerBuilderParameters
	{
        private readonly GraphicalNode m_rootNode;
        private readonly IGraphicalTreeItem m_markerLeaf;
        private readonly string m_displayedText;
        private readonly double m_value;

        public MarkerBuilderParameters( GraphicalNode rootNode, string displayedText, GraphicalTreeItem markerLeaf, double value )
        {
            // A null leaf is replaced by a NullGraphicalTreeItem. Later code can then add it to
            // the tree and set Size or RadialLocation without null checks.
            if( markerLeaf == null )
            {
                m_markerLeaf = new NullGraphicalTreeItem();
            }
            else 
            {
                m_markerLeaf = markerLeaf;
            }
            m_rootNode = rootNode;
            m_displayedText = displayedText;
            m_value = value;
        }        

        public double Value
        {
            get 
            {
                return m_value;            
            }
        }

        public GraphicalNode RootNode
        {
            get 
            {
                return m_rootNode;            
            }
        }

        public IGraphicalTreeItem MarkerLeaf
        {
            get 
            {
                return m_markerLeaf;            
            }
        }

        public string DisplayedText
        {
            get
            {
                return m_displayedText;            
            }
        }
    
    }

	internal class MarkerBuilder
	{

		private MarkerBuilderParameters m_params;


        public MarkerBuilder( MarkerBuilderParameters parameters )
        {
            m_params = parameters;
        }

        public TextLeaf AddMarkerLeaf( ILabeledElementContainer labeledElementContainer, UpdateEventArgs e )
        {
            
            ILabeledElement element = labeledElementContainer.LabeledElement;
            
            LabelAttributes label = element.Label;
            Scale relatedScale = element.RelatedBaseSection.RelatedScale;
            float csThickness = relatedScale.AppliedThickness;
			// Sizes are fractions of the scale thickness. For example, thickness 0.2 and element
			// Size 1 give size 0.1 and offsetOrigin 0.9, the middle of a band that ends at radius
			// 1.
			float offsetOrigin = 1 - ( csThickness / 2 );
			float size = element.Size * csThickness / 2;

            // The leaf is added before Size is set. Both builders read MarkerLeaf.Size later to
            // place the text.
            m_params.RootNode.Items.Add( m_params.MarkerLeaf );
            m_params.MarkerLeaf.Size = size;

            float yCoordinate = 1; 
            float angle = 0; 

            switch( element.Position )
            {
                // With thickness 0.2 and size 0.1 this gives 1 - 0.2 - 0.1 = 0.7, just inside the
                // band. The marker is turned by 180.
                case Position.Bottom:
                    yCoordinate -= csThickness;
                    yCoordinate -= size;
                    angle = 180;
                    break;
                case Position.Custom:
                    // The custom value is turned into rendering-system height, with its sign kept
                    // by Math.Sign. A negative PositionCustom also turns the marker by 180.
                    float adjustement = ( Math.Sign( element.PositionCustom ) * element.RelatedGauge.RenderingSystem.ToSystemHeight( element.PositionCustom ) );
				    yCoordinate = offsetOrigin + adjustement;
					if( element.PositionCustom < 0 )
					{
						angle = 180;
					}
                    break;
                case Position.Top:
                    // Top places the marker one marker size beyond radius 1, for example at 1.1.
                    yCoordinate += size;
                    break;
                default:
                    yCoordinate = offsetOrigin;
                    break;
            }

            if( relatedScale is LinearScale )
            {            
                angle += 90;            
                // On a linear scale the value gives the X offset. Subtracting 1 maps the
                // radial-style coordinate to a vertical offset, so 1 becomes 0 and 0.7 becomes
                // -0.3. The extra 90 degrees rotates the marker to suit a straight axis.
                m_params.RootNode.Offset = new PointF( relatedScale.GetCoordinate( m_params.Value ), yCoordinate - 1 );
            }
            else 
            {
                // On a radial scale the root node sits at radius yCoordinate and at the angle the
                // scale gives for the value.
                m_params.RootNode.RadialLocation = new RadialPoint( yCoordinate, relatedScale.GetCoordinate( m_params.Value ) );            
            }
			
			m_params.MarkerLeaf.RadialLocation = new RadialPoint( 0, angle );

            TextLeaf markerTextLeaf = null;
			// No text leaf is made when the label is hidden, the font factor is zero, or the text
			// is empty. In those cases the method returns null.
			if( label.Visible && relatedScale.FontSizeFactor != 0 && !GaugeUtils.IsNullOrEmpty( m_params.DisplayedText ) )
			{
                markerTextLeaf = AddTextLeaf( labeledElementContainer, e );
            }

            return markerTextLeaf;
        }


        private TextLeaf AddTextLeaf( ILabeledElementContainer elementContainer, UpdateEventArgs e )
        {	
			LabelBuilder builder;
			// This compares exact types, so a gauge of a type derived from RadialGauge gets the
			// linear builder.
			if( elementContainer.LabeledElement.RelatedGauge.GetType() == typeof( RadialGauge ) )
			{
				builder = new RadialLabelBuilder( m_params );
			}
			else
			{
				builder = new LinearLabelBuilder( m_params );
			}

			TextLeaf markerTextLeaf = builder.CreateTextLeaf( elementContainer, e );
			
			m_params.RootNode.Items.Add( markerTextLeaf );
			
            return markerTextLeaf;
		}
	}

	internal abstract class LabelBuilder 
	{

		private MarkerBuilderParameters m_parameters;


        public LabelBuilder( MarkerBuilderParameters parameters )
        {
			m_parameters = parameters;
		}

		protected MarkerBuilderParameters Params
		{
			get
			{
				return m_parameters;
			}
		}

        public abstract TextLeaf CreateTextLeaf( ILabeledElementContainer elementContainer, UpdateEventArgs e );
    }

	internal sealed class RadialLabelBuilder : LabelBuilder
	{

		/// <summary>
		/// Set by CreateTextLeaf and read by AdjustOffsetPositionForHorizontalLabel, so the
		/// measuring must happen first.
		/// </summary>
		private SizeF m_textSize;

		public RadialLabelBuilder( MarkerBuilderParameters parameters ) : base( parameters )
		{
		}

		public override TextLeaf CreateTextLeaf( ILabeledElementContainer elementContainer, UpdateEventArgs e )
		{
            LabelAttributes label = elementContainer.LabeledElement.Label;
            Scale relatedScale = elementContainer.LabeledElement.RelatedBaseSection.RelatedScale;

			m_textSize = e.MesureString( this.Params.DisplayedText, label.Font );

			StringAlignment hAlignment = StringAlignment.Center;
			StringAlignment vAlignment = StringAlignment.Center;

			float angle = 0;

			switch( label.Orientation )
			{
				case LabelOrientation.Horizontal:
					// Negating the root node's angle cancels its rotation, so the text is drawn
					// level.
					angle = -this.Params.RootNode.RadialLocation.Angle;
					break;
				case LabelOrientation.Perpendicular:
					// For root angles strictly between 90 and 270 the text is turned a half turn.
					if( this.Params.RootNode.RadialLocation.Angle > 90 && ( this.Params.RootNode.RadialLocation.Angle < 270 ) )
					{
                        angle = 180;
					}
                    break;
                case LabelOrientation.Tangent:
                default:
                    angle = -90;
                    break;
            }
            
            float yCoordinate = 0;

			switch( label.Position )
			{
				case Position.Custom:
                    yCoordinate = label.PositionCustom;
					break;
				case Position.Top:
					yCoordinate = 1;
					switch( label.Orientation )
					{
						case LabelOrientation.Horizontal:

							break;
						case LabelOrientation.Tangent:
							vAlignment = StringAlignment.Far;
							break;
						case LabelOrientation.Perpendicular:
							hAlignment = ( angle == 180 ) ? StringAlignment.Far : StringAlignment.Near;
							break;
					}
					break;
				case Position.Bottom:
					yCoordinate = -1;
					switch( label.Orientation )
					{
						case LabelOrientation.Horizontal:

							break;
						case LabelOrientation.Tangent:
							vAlignment = StringAlignment.Near;
							break;
						case LabelOrientation.Perpendicular:
							hAlignment = ( angle == 180 ) ? StringAlignment.Near : StringAlignment.Far;
							break;
					}
					break;
				default:
                    yCoordinate = 0f;
					break;
            }

            // ±1 is scaled by marker size, so Top and Bottom labels sit on the marker's outer or
            // inner edge. The alignments set in this switch make the text extend away from the
            // marker.
            yCoordinate *= Params.MarkerLeaf.Size;
            
            TextLeafAdapter adapter = new TextLeafAdapter( label, Params.DisplayedText, m_textSize, hAlignment, vAlignment );
            TextLeaf markerTextLeaf = new TextLeaf( new LabelHitZoneTarget( elementContainer, Params.DisplayedText, Params.Value ), adapter );
            
			markerTextLeaf.RadialLocation = new RadialPoint( 0, angle );
			markerTextLeaf.Offset = new PointF( yCoordinate, 0 );

            markerTextLeaf.Size *= relatedScale.FontSizeFactor;
            markerTextLeaf.UseAbsoluteSizing = label.Font.Size == GaugeFontSize.Fixed;

			if( label.Orientation == LabelOrientation.Horizontal )
			{
				if( label.Position == Position.Bottom || label.Position == Position.Top )
				{					
                    // For level labels at Top or Bottom, a further offset moves the text so its
                    // box edge, not its center, touches the marker.
                    PointF newOffset = AdjustOffsetPositionForHorizontalLabel( elementContainer, markerTextLeaf.Size, markerTextLeaf.RadialLocation.Angle, e );
					markerTextLeaf.ExtraLocalOffset = newOffset;
				}
			}

			return markerTextLeaf;
		}

		/// <summary>
		/// Returns the point where a ray at the label's angle leaves the text box, measured from
		/// the box center. That point is the half-size of the text, reduced toward one axis.
		/// </summary>
		private PointF AdjustOffsetPositionForHorizontalLabel( ILabeledElementContainer labeledElementContainer, float sizeTextLeaf, float angleTextLeaf, UpdateEventArgs e )
		{
            LabelAttributes label = labeledElementContainer.LabeledElement.Label;

            // Absolute angle value
			float angleTextLeafAbs = Math.Abs( angleTextLeaf );
			
			float angleOuterRadius = 0;
			// Calcul correct angle
			if( angleTextLeafAbs > 90 && angleTextLeafAbs <= 180 )
			{
                angleOuterRadius = 180 - angleTextLeafAbs;
			}
			else if( angleTextLeafAbs > 270 && angleTextLeafAbs < 360 )
			{
                angleOuterRadius = 360 - angleTextLeafAbs;			
			}
			else 
			{
                angleOuterRadius = angleTextLeafAbs;
			}

			// Convert in radian
			float angle = angleOuterRadius * ( float ) Math.PI / 180;
			// Calcul tangent angle
			float tanAngle = ( float ) Math.Tan( angle );
			
			// Calcul auxilary values
			float x = 0; 
			float y = 0;
			// At 0 degrees the ray leaves through the side edge, at half the width.
			if( angleOuterRadius == 0 )
			{
                x = m_textSize.Width / 2;
			}
			else 
			{
				// For example, with a 40x10 text at 60 degrees, x = 10 / (2 × 1.732) ≈ 2.89, which
				// is within 20, so y = 5 and the ray leaves through the top edge. At 10 degrees, x
				// ≈ 28.4 is more than 20, so x is capped at 20 and y = 20 × 0.176 ≈ 3.5, the side
				// edge.
				x = m_textSize.Height / ( 2 * tanAngle );
				if( x > m_textSize.Width / 2 )
				{
					x = m_textSize.Width / 2;
					y = x * tanAngle;
				}
				else 
				{
                    y = m_textSize.Height / 2;
				}
			}

			// Treat the direction of outer radius. half trig is important for the direction!!!
			if( angleTextLeafAbs > 90 && angleTextLeafAbs <= 270 )
			{
				x *= -1;
			}

			if( angleTextLeafAbs > 180 && angleTextLeafAbs < 360 )
			{
				y *= -1;
			}

			// Then see label position
			if( label.Position == Position.Bottom )
			{
				// A Bottom label is on the other side of the marker, so the whole offset is
				// reversed.
				x *= -1;
				y *= -1;
			}

			return new PointF( x, y );

		}
	}


	internal sealed class LinearLabelBuilder : LabelBuilder
	{
		public LinearLabelBuilder( MarkerBuilderParameters parameters ) : base( parameters )
		{

		}

		public override TextLeaf CreateTextLeaf( ILabeledElementContainer labeledElementContainer, UpdateEventArgs e )
		{
            ILabeledElement element = labeledElementContainer.LabeledElement;
            LabelAttributes label = element.Label;
            Scale relatedScale =  labeledElementContainer.LabeledElement.RelatedBaseSection.RelatedScale;

			StringAlignment hAlignment = StringAlignment.Center;
			StringAlignment vAlignment = StringAlignment.Center;

            Orientation renderingSystemOrientation = element.RelatedGauge.RenderingSystem.Orientation;

			LabelOrientation orientation;
			// On a vertical rendering system the orientations are swapped: Horizontal becomes
			// Perpendicular and every other value becomes Horizontal. The text then keeps its
			// intended look after the axis turns.
			if( renderingSystemOrientation == Orientation.Horizontal )
			{
				orientation = label.Orientation;
			}
			else
			{
				if( label.Orientation == LabelOrientation.Horizontal )
				{
					orientation = LabelOrientation.Perpendicular;
				}
				else
				{
					orientation = LabelOrientation.Horizontal;
				}
			}

			float angle = 0;
			switch( orientation )
			{
				case LabelOrientation.Perpendicular:
					angle = 90;
					break;
				default:
					angle = 0;
					break;
            }
            
            SizeF textSize = e.MesureString( Params.DisplayedText, label.Font );
			float offsetX = 0;
 
            // HorizontalOffset is a multiple of the text's extent along the axis. For example, 0.5
            // with a level 40-wide text gives 20, before the font scaling below.
            if( labeledElementContainer.HorizontalOffset != 0 )
            {
                if( orientation == LabelOrientation.Perpendicular )
                {
                    offsetX = textSize.Height;
                }
                else
                {
                    offsetX = textSize.Width;
                }
                offsetX *= labeledElementContainer.HorizontalOffset;
            }

            offsetX *= element.RelatedGauge.RenderingSystem.FontFactorSize * relatedScale.FontSizeFactor;

            float offsetY = 0;
			switch( label.Position )
			{
				case Position.Custom:
                    offsetY = label.PositionCustom;
					break;
				case Position.Top:
					// As on the radial builder, ±1 times the marker size places the label on one
					// side of the marker. The alignment makes the text extend away from it.
					offsetY = 1;
					switch( orientation )
					{
                        case LabelOrientation.Horizontal:
                        case LabelOrientation.Tangent:
							vAlignment = StringAlignment.Far;
							break;
						case LabelOrientation.Perpendicular:
							hAlignment = StringAlignment.Near;
							break;
					}
					break;
				case Position.Bottom:
					offsetY = -1;
					switch( orientation )
					{
                        case LabelOrientation.Horizontal:
                        case LabelOrientation.Tangent:
							vAlignment = StringAlignment.Near;
							break;
						case LabelOrientation.Perpendicular:
							hAlignment =  StringAlignment.Far ;
							break;
					}
					break;
				default:
                    offsetY = 0;
					break;
            }
			offsetY *= Params.MarkerLeaf.Size;

            // On a vertical axis a label set to Horizontal ends up at 90 + 180 = 270 degrees and
            // is aligned Far.
            if( renderingSystemOrientation == Orientation.Vertical )
			{
				if( label.Orientation == LabelOrientation.Horizontal )
				{
					angle += 180;
					hAlignment = StringAlignment.Far;
				}
            }
            
			TextLeafAdapter adapter = new TextLeafAdapter( label, Params.DisplayedText, textSize, hAlignment, vAlignment );
			TextLeaf markerTextLeaf = new TextLeaf( new LabelHitZoneTarget( labeledElementContainer, Params.DisplayedText, Params.Value ), adapter );
			
			// The font factor of the rendering system and the scale's factor are multiplied
			// together, matching the scaling applied to offsetX.
			markerTextLeaf.Size = element.RelatedGauge.RenderingSystem.FontFactorSize;
			markerTextLeaf.Size *= relatedScale.FontSizeFactor;
			
            markerTextLeaf.UseAbsoluteSizing = label.Font.Size == GaugeFontSize.Fixed;
			markerTextLeaf.Offset = new PointF( offsetX, offsetY );
			markerTextLeaf.RadialLocation = new RadialPoint( 0, angle );

			return markerTextLeaf;
		}
	}

}
