/*
 * Scale bar whose drawing parameters come from a lazily built adapter. The adapter reads
 * thickness, border, color and value range straight from the owning scale, and fixes the rest:
 * solid fill, backward-diagonal pattern, no alternate color, and a gradient that never spans the
 * full range. The border is created once in the constructor. It is bound to the same section
 * object with the scale-border palette target.
 */
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using System.ComponentModel;
using System.Drawing;

namespace DravoTec.WinForms.Gauge
{
	#region ScaleBar

	/// <summary>
	/// Manages the scale bar.
	/// </summary>
	public sealed class ScaleBar : BaseSectionBar, IRangeBar
	{
		private sealed class ScaleRangeLeafAdapter : IRangeLeafAdapter
		{
			private readonly Scale m_scale;

			public ScaleRangeLeafAdapter(Scale scale)
			{
				m_scale = scale;
			}

			/// <summary>
			/// A RadialScale gets radius 1 and any other kind of scale gets 0.
			/// </summary>
			float IRangeLeafAdapter.Radius => m_scale is RadialScale ? 1f : 0;

			float IRangeLeafAdapter.AppliedThickness => m_scale.AppliedThickness;

			BarBorder IRangeLeafAdapter.Border => m_scale.Bar.Border;

			Color IRangeLeafAdapter.AlternateColor => Color.Empty;

			/// <summary>
			/// The color is the scale's own applied color, read through IColorable, not a color
			/// stored on the bar.
			/// </summary>
			Color IRangeLeafAdapter.Color => ((IColorable)m_scale).AppliedColor;

			System.Drawing.Drawing2D.HatchStyle IRangeLeafAdapter.Pattern => System.Drawing.Drawing2D.HatchStyle.BackwardDiagonal;

			StripFillType IRangeLeafAdapter.FillType => StripFillType.Solid;

			double IRangeLeafAdapter.MinValue => m_scale.MinValue;

			double IRangeLeafAdapter.MaxValue => m_scale.MaxValue;

			bool IRangeLeafAdapter.UseFullRangeForGradient => false;
		}

		private readonly BarBorder m_border;

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="scale">Related scale.</param>
		public ScaleBar(Scale scale) : base(scale)
		{
			// m_section is assigned by the base constructor from the scale argument, so it is
			// ready here to bind the border to the scale-border palette entry.
			m_border = new BarBorder(m_section, PaletteMappingTarget.ScaleBorder);
		}

		/// <summary>
		/// Gets the border of the scale bar.
		/// </summary>
		///<image src="~/widgets/Gauge/ScaleBar/Stripes.gif"/>
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[EldevexDescription("ScaleBar.Stripes")]
		[System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public BarBorder Border => m_border;

		ScaleRangeLeafAdapter m_adapter;

		internal override IRangeLeafAdapter Adapter
		{
			get
			{
				// Built on first access and then reused. The cast relies on m_section holding the
				// Scale that was passed to the constructor.
				if (m_adapter is null)
					m_adapter = new ScaleRangeLeafAdapter((Scale)m_section);
				return m_adapter;
			}
		}
	}
	#endregion
}
