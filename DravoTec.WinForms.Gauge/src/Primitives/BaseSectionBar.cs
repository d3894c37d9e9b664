/*
 * Presents a section's bar as an element of its own that can be viewed and hit-tested, while
 * storing nothing but a reference to its section. Colour, alpha, applied colour, tooltip and gauge
 * are all forwarded to that section. Subclasses supply an Adapter, which BaseSection passes into
 * the RangeLeaf it builds for the bar.
 */
using DravoTec.WinForms.Gauge.Designer.Services;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Labeling;
using System.Drawing;
using System.Drawing.Design;

namespace DravoTec.WinForms.Gauge.Primitives
{
    /// <summary>
    /// Bar view of a section; its colour, transparency and tooltip are all read from and written to
    /// the owning section.
    /// </summary>
    [System.ComponentModel.TypeConverter(typeof(Designer.ExpandableElementTypeConverter))]
	public abstract class BaseSectionBar : BaseViewable, IColorable, IViewable, IElement, IGaugeServiceProviderContainer, IHitTestTarget
	{
		/// <summary>
		/// Every forwarded member reads from or writes to this; it is fixed at construction.
		/// </summary>
		protected readonly BaseSection m_section;

		internal override BaseGauge RelatedGauge
		{
			get
			{
				return this.m_section.RelatedGauge;
			}
		}

		[EldevexCategory(EldevexCategoryType.Appearance)]
		[System.ComponentModel.NotifyParentProperty(true)]
		[EldevexDescription("BaseSectionBar.Color")]
		public Color Color
		{
			get
			{
				return this.m_section.Color;
			}
			set
			{
				// Writes go to the section, so the section and its bar always show one colour.
				this.m_section.Color = value;
			}
		}

		[SysaVo.WinForms.Internal.HiddenAPI]
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public bool ShouldSerializeColor()
		{
			// Always serialises the colour, as the value lives on the section and has no default
			// here.
			return true;
		}

		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		[SysaVo.WinForms.Internal.HiddenAPI]
		public void ResetColor()
		{
			// Resetting here resets the section's own colour.
			this.m_section.ResetColor();
		}

		byte IColorable.AlphaTransparency
		{
			get
			{
				return ((IColorable)this.m_section).AlphaTransparency;
			}
		}

		Color IColorable.AppliedColor
		{
			get
			{
				return ((IColorable)this.m_section).AppliedColor;
			}
		}

		internal BaseSectionBar(BaseSection section)
		{
			this.m_section = section;
		}

		/// <summary>
		/// Read by BaseSection.rootNode_Update when it builds the bar's RangeLeaf.
		/// </summary>
		internal abstract IRangeLeafAdapter Adapter
		{
			get;
		}

		string IHitTestTarget.ToolTip
		{
			get
			{
				return ((IHitTestTarget)this.m_section).ToolTip;
			}
			// Setting the bar's tooltip changes the section's tooltip.
			set
			{
				((IHitTestTarget)this.m_section).ToolTip = value;
			}
		}

		string IHitTestTarget.DisplayedToolTip
		{
			get
			{
				return ((IHitTestTarget)this.m_section).DisplayedToolTip;
			}
		}
	}
}
