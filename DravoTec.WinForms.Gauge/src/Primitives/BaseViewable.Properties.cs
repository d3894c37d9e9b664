/*
 * Defines BaseViewable's visibility, layer index and layer cache type, each with a ShouldSerialize
 * and Reset pair. Setters store through the property manager so values are tracked as set.
 * Visible's setter and every Reset method invalidate the related gauge's tree; the LayerIndex and
 * LayerCacheType setters don't. Visibility can come from a linked viewable instead of the stored
 * value.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Primitives
{
	partial class BaseViewable : IElement
	{
		/// <summary>
		/// The base returns null, so visibility is never linked unless a subclass overrides this.
		/// </summary>
		internal virtual IViewable ViewableLink
		{
			get { return null; }
		}

        [TypeConverter(typeof(AutoBooleanTypeConverter))]
        [EldevexCategory(EldevexCategoryType.Layout), EldevexDescription("BaseViewable.Visible"), NotifyParentProperty(true)]
        public bool Visible
        {
            get
            {
                // While a link exists and visibility isn't marked modified, the linked viewable's
                // value replaces the stored one.
                if(IsLinkedVisible()) return ViewableLink.Visible;
                // DefaultVisible is passed as a delegate, so a subclass override can supply the
                // fallback.
                return Properties.Get(m_visible, PropertyIndex.Visible, () => DefaultVisible);
			}
            set {
                m_visible = Properties.Set(value, PropertyIndex.Visible);
				// VisibilityChanged fires on every assignment, even when the value doesn't change.
				if(VisibilityChanged!=null) VisibilityChanged(this, EventArgs.Empty);
				InvalidateGauge();
            }
        }

		[EditorBrowsable(EditorBrowsableState.Never)]
		[HiddenAPI]
		public bool IsLinkedVisible()
		{
			return ViewableLink!=null && !m_visibleModified;
		}
		
		protected internal virtual bool DefaultVisible
		{
			get { return true; }
		}

		#region IElement Members

		void IElement.InvalidateGauge()
		{
			InvalidateGauge();
		}

		internal void InvalidateGauge()
		{
			BaseGauge relatedGauge=RelatedGauge;
			// No related gauge means there is nothing to invalidate.
			if(relatedGauge!=null) relatedGauge.InvalidateTree();
		}

		#endregion

		private void Repaint()
		{
			InvalidateGauge();
		}

		#region IElement Members

		BaseGauge IElement.RelatedGauge
		{
			get { return RelatedGauge; }
		}

		#endregion


		[Browsable(false)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue(-1)]
		public int LayerIndex
		{
			get
			{
				return m_layerIndex;
			}
			set {
				m_layerIndex = Properties.Set(value, PropertyIndex.LayerIndex);
			}
		}
		
		[Category("Caching"), DefaultValue(LayerCacheType.Uncompressed)]
		public virtual LayerCacheType LayerCacheType
		{
			get
			{
				return m_layerCacheType;
			}
			set
			{
				m_layerCacheType = Properties.Set(value, PropertyIndex.LayerCacheType);
			}
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeVisible()
		{
			return Properties.IsSet(PropertyIndex.Visible);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetVisible()
		{
			// The reset uses the virtual DefaultVisible, so subclasses decide what visibility is
			// restored.
			m_visible = Properties.Reset<bool>(PropertyIndex.Visible, DefaultVisible);
			Repaint();
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeLayerIndex()
		{
			return Properties.IsSet(PropertyIndex.LayerIndex);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetLayerIndex()
		{
			// -1 matches the DefaultValue attribute and the constructor's initial value.
			m_layerIndex = Properties.Reset<int>(PropertyIndex.LayerIndex, -1);
			Repaint();
		}

		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeLayerCacheType()
		{
			return Properties.IsSet(PropertyIndex.LayerCacheType);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetLayerCacheType()
		{
			// Uncompressed matches the DefaultValue attribute on LayerCacheType.
			m_layerCacheType = Properties.Reset<LayerCacheType>(PropertyIndex.LayerCacheType, LayerCacheType.Uncompressed);
			Repaint();
		}
	}
}
