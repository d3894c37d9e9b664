/*
 * Root of the gauge element hierarchy. It holds shared visibility and layering state and resolves
 * services through the related gauge.
 */
using System;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Primitives
{
	[TypeConverter(typeof(ExpandableElementTypeConverter))]
	public abstract partial class BaseViewable : IViewable, IGaugeServiceProviderContainer, ILayerableIndexedElement
	{
		bool m_visible;
		bool m_visibleModified;
		int m_layerIndex;
		LayerCacheType m_layerCacheType;

		internal abstract BaseGauge RelatedGauge
		{
			get;
		}

		internal event EventHandler VisibilityChanged;

		internal BaseViewable()
		{
			// LayerIndex starts at -1, the value ResetLayerIndex restores. m_visible starts false,
			// but the Visible getter gives the property manager DefaultVisible as a fallback.
			m_layerIndex=-1;
			m_visible=false;
			m_visibleModified=false;
		}

		// IGaugeServiceProviderContainer

		object IGaugeServiceProviderContainer.GetProvider()
		{
			// Returns null when the element isn't attached to a gauge.
			return RelatedGauge != null ? ((IGaugeServiceProviderContainer) RelatedGauge).GetProvider() : null;
		}
	}
}
