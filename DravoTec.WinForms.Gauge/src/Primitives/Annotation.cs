/*
 * Base type for gauge annotations. It hands tree and collection membership to an internal
 * BaseElementItem, owns the layout attributes and angle, and records which gauge it belongs to.
 * The constructor hooks the root node's Update event, so every tree update re-positions the
 * annotation.
 */
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.Designer.Services;
using SysaVo.WinForms.Internal;
using System.Drawing.Design;
using DravoTec.WinForms.Gauge.Customization;
using System.Diagnostics.CodeAnalysis;

namespace DravoTec.WinForms.Gauge.Primitives
{
	[TypeConverter(typeof(InstanceDescriptorElementTypeConverter))]
	public abstract partial class Annotation : BaseViewable, IElementItem, ITreeElement, IBaseGaugeElement, IHasLayout, IRotatable
	{
		const float c_defaultAngle = 0f;

		LayoutAttributes m_layout;
		float m_angle;
		BaseGauge m_relatedGauge;
		readonly IElementItem m_aggregate;
		bool m_hookedUpToEvent;

		internal Annotation()
		{
			// The aggregate must exist before RootNode is read, because RootNode is taken from it.
			m_aggregate = new BaseElementItem();
			m_layout = new LayoutAttributes(this, true);
			m_angle = c_defaultAngle;
			RootNode.Update += rootNode_Update;
		}

		#region IElementItem Members

		object ITreeElement.Root {
			get {
				return m_aggregate.Root;
			}
		}

		internal GraphicalNode RootNode {
			get {
				// The aggregate's root is cast to GraphicalNode. The constructor's Update
				// subscription and rootNode_Update both rely on that cast.
				return (GraphicalNode) m_aggregate.Root;
			}
		}

		ElementItemCollection IElementItem.Collection {
			get {
				return m_aggregate.Collection;
			}
		}

		void IElementItem.SetCollection(ElementItemCollection collection, int index) {
			m_aggregate.SetCollection(collection, index);
		}

		#endregion

		#region IBaseGaugeElement Members

		BaseGauge IBaseGaugeElement.ParentGauge {
			get {
				return m_relatedGauge;
			}
			set {
				// InvalidateGauge reads the newly set gauge, so setting null skips the repaint.
				m_relatedGauge=value;
				InvalidateGauge();
			}
		}

		internal override BaseGauge RelatedGauge {
			get {
				return m_relatedGauge;
			}
		}
		#endregion
	}
}
