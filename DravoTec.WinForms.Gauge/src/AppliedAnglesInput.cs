/*
 * Supplies the start and sweep angles applied to a radial scale, together with that scale;
 * DefaultAppliedAngleInput answers with the values it was given.
 */
using System.Diagnostics.Contracts;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Primitives;
using SysaVo.WinForms.Internal;


namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// The appliedAngles source
	/// </summary>
	public interface IAppliedAnglesInput
	{
		float StartAngle { get; }

		float SweepAngle { get; }

		RadialScale RelatedScale { get; }
	}

	/// <summary>
	/// Holds fixed angle values given at construction. Nothing recomputes them later.
	/// </summary>
	class DefaultAppliedAngleInput : IAppliedAnglesInput
	{
		/// <summary>
		/// Readonly, so the values passed to the constructor are the ones every getter returns.
		/// </summary>
		private readonly float m_startAngle;
		private readonly float m_sweepAngle;
		private readonly RadialScale m_relatedScale;

		public DefaultAppliedAngleInput(float startAngle, float sweepAngle, RadialScale scale)
		{
			m_startAngle = startAngle;
			m_sweepAngle = sweepAngle;
			m_relatedScale = scale;

		}

		/// <summary>
		/// Implemented explicitly, so the angles and the scale are read only through an
		/// IAppliedAnglesInput reference.
		/// </summary>
		float IAppliedAnglesInput.StartAngle
		{
			get { return m_startAngle; }
		}
		float IAppliedAnglesInput.SweepAngle
		{
			get { return m_sweepAngle; }
		}
		RadialScale IAppliedAnglesInput.RelatedScale
		{
			get { return m_relatedScale; }
		}
	}
}
