/*
 * Section bar that draws with its own section's color and value range. Radius, thickness, border,
 * alternate color, pattern and fill type are forwarded on every read to the adapter of the owning
 * scale's bar, so a section follows the look of the scale bar it lies on.
 */
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using System.Drawing;

namespace DravoTec.WinForms.Gauge
{
	#region SectionBar

	/// <summary>
	/// Manages the section bar.
	/// </summary>
	public sealed class SectionBar : BaseSectionBar
	{
		private sealed class SectionBarRangeLeafAdapter : IRangeLeafAdapter
		{
			private readonly Section m_section;

			public SectionBarRangeLeafAdapter(Section section)
			{
				m_section = section;
			}

			/// <summary>
			/// Looked up on each access instead of cached, so it follows the section's current
			/// scale. This needs RelatedScale to be non-null, which holds only after a parent scale
			/// has been assigned.
			/// </summary>
			private IRangeLeafAdapter ScaleAdapter => m_section.RelatedScale.Bar.Adapter;

			float IRangeLeafAdapter.Radius => ScaleAdapter.Radius;

			float IRangeLeafAdapter.AppliedThickness => ScaleAdapter.AppliedThickness;

			BarBorder IRangeLeafAdapter.Border => ScaleAdapter.Border;

			Color IRangeLeafAdapter.AlternateColor => ScaleAdapter.AlternateColor;

			Color IRangeLeafAdapter.Color => ((IColorable)m_section).AppliedColor;

			System.Drawing.Drawing2D.HatchStyle IRangeLeafAdapter.Pattern => ScaleAdapter.Pattern;

			StripFillType IRangeLeafAdapter.FillType => ScaleAdapter.FillType;

			double IRangeLeafAdapter.MinValue => m_section.MinValue;

			double IRangeLeafAdapter.MaxValue => m_section.MaxValue;

			bool IRangeLeafAdapter.UseFullRangeForGradient => false;
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="section">Related section.</param>
		public SectionBar(Section section) : base(section)
		{
		}

		SectionBarRangeLeafAdapter m_adapter;
		internal override IRangeLeafAdapter Adapter
		{
			get
			{
				// Created once on first use. The cast relies on the constructor having received a
				// Section.
				if (m_adapter is null)
					m_adapter = new SectionBarRangeLeafAdapter((Section)m_section);
				return m_adapter;
			}
		}
	}
	#endregion
}
