/*
 * Exposes Annotation's designer-facing properties and finds its preferred anchor point from the
 * related gauge's border style. Angle changes go through the property manager so they are tracked
 * as set, and the gauge is then invalidated. SetPreferredLocation subscribes once to the border's
 * StyleChanged event. After that, every style change re-applies the anchor, so the annotation
 * follows border restyling.
 */
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Reflection;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Primitives
{
	partial class Annotation
	{
		/// <summary>
		/// Tells the resource library which inner element this annotation is when it looks up the
		/// anchor.
		/// </summary>
		internal abstract GaugeInnerElement InnerElementType
		{
			get;
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeAngle()
		{
			return Properties.IsSet(PropertyIndex.Angle);
		}

        [EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetAngle()
        {
			// Restores the default angle of 0, clears the set flag through the property manager,
			// then invalidates the gauge.
			m_angle = Properties.Reset<float>(PropertyIndex.Angle, c_defaultAngle);
			Repaint();
        }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [EldevexCategory(EldevexCategoryType.Layout), NotifyParentProperty(true)]
        public LayoutAttributes Layout {
			get {
				return m_layout;
			}
		}

        [Editor("DravoTec.Designer.Gauge.AnnotationAngleEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
        [EldevexDescription("Annotation.Angle"), NotifyParentProperty(true)]
		[DefaultValue(c_defaultAngle)]
        [EldevexCategory(EldevexCategoryType.Layout)]
        public float Angle {
            get
            {
                return m_angle;
            }
            set
            {
                // Values are reduced with ShareUtils.ReduceAngle before they are stored and marked
                // set.
                m_angle = Properties.Set(ShareUtils.ReduceAngle(value), PropertyIndex.Angle);
				InvalidateGauge();
            }
        }

		protected virtual float AppliedAngle {
			get {
				float angle = Angle;
				// The linear rendering system rotates vertical layouts by 90 degrees. Subtracting
				// 90 offsets that, so an angle of 0 is applied as -90.
				if(RelatedGauge.RenderingSystem.Orientation==Orientation.Vertical) angle -= 90;
				return angle;
			}
		}
        
		private void Repaint()
        {
			InvalidateGauge();
		}

		[Browsable(false)]
		public PointF PreferredLocation
		{
			get
			{
				BaseGauge relatedBaseGauge=RelatedGauge;
				// Without a gauge there is no border to ask, so the empty point is returned.
				if(relatedBaseGauge==null) return PointF.Empty;

				GaugeInnerElement innerElementType=InnerElementType;

				if(relatedBaseGauge is RadialGauge) {
					RadialBorder radialBorder=((relatedBaseGauge as RadialGauge)).Border;
					return ResourceLibrary.Current.GetRadialBorder(radialBorder.BorderStyle).GetPreferredLocationAnchor(innerElementType, relatedBaseGauge.GaugeType);
				}
				else {
					StyleTargetTypes target;
					LinearBorder linearBorder = null;
					if(relatedBaseGauge is DigitalPanel) {
						linearBorder = ((relatedBaseGauge as DigitalPanel)).Border;
						target = StyleTargetTypes.DigitalPanel;
					}
					else {
						linearBorder = ((LinearGauge) relatedBaseGauge).Border;
						// Any gauge that is neither radial nor a digital panel is cast to
						// LinearGauge. Its GaugeType then picks the horizontal or vertical style
						// target.
						target = relatedBaseGauge.GaugeType==GaugeType.HorizontalGauge ? StyleTargetTypes.HorizontalGauge : StyleTargetTypes.VerticalGauge;
					}

					return ResourceLibrary.Current.GetLinearBorder(linearBorder.BorderStyle, target).GetPreferredLocationAnchor(innerElementType, relatedBaseGauge.GaugeType);
				}
			}
		}

		[Browsable(false)]
		public void SetPreferredLocation()
		{
			LayoutAttributes layout=Layout;
			BaseGauge relatedBaseGauge=RelatedGauge;
			// Without a gauge the layout is left untouched and no event is hooked.
			if(relatedBaseGauge==null) return;

			GaugeInnerElement innerElementType=InnerElementType;

			Border border = null;
			if(relatedBaseGauge is RadialGauge) {
				RadialBorder radialBorder=((relatedBaseGauge as RadialGauge)).Border;
				border = radialBorder;
			}
			else {
				LinearBorder linearBorder = null;
				if(relatedBaseGauge is DigitalPanel) {
					linearBorder = ((relatedBaseGauge as DigitalPanel)).Border;
				}
				else {
					linearBorder = ((LinearGauge) relatedBaseGauge).Border;
				}
				border = linearBorder;
			}

			// The flag ensures the StyleChanged handler is attached only once.
			if(!m_hookedUpToEvent) {
				border.StyleChanged+=border_StyleChanged;
				m_hookedUpToEvent=true;
			}

			// Switches the layout to anchor-point targeting, then stores the anchor found by
			// PreferredLocation.
			layout.Target = LayoutTarget.AnchorPoint;
			layout.AnchorPointPreferredLocation = PreferredLocation;
		}

		private void border_StyleChanged(object sender, System.EventArgs e)
		{
			// Re-runs the lookup so the anchor of the new border style is applied.
			SetPreferredLocation();
		}
	}
}
