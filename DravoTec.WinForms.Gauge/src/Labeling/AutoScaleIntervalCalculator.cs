using System;

namespace DravoTec.WinForms.Gauge.Labeling
{
	/// <summary>
	/// Class responsible for the computation of an auto-scale interval given certain 
	/// constraints such as minimum/maximum value and an interval.
	/// </summary>
	sealed internal class AutoScaleIntervalCalculator
	{
		/// <summary>
		/// Initializes an instance of the AutoScaleIntervalCalculator class.
		/// </summary>
		/// <param name="scale">Associate scale.</param>
		public AutoScaleIntervalCalculator(Scale scale)
			:
			this(scale, null)
		{
		}

		/// <summary>
		/// Initializes an instance of the AutoScaleIntervalCalculator class.
		/// </summary>
		/// <param name="scale">Associate scale.</param>
		/// <param name="autoScaleInterval">Initial auto-scale interval.</param>
		/// <remarks>
		/// This constructor is useful as it allows to save/restore the state of the 
		/// auto-scale interval.
		/// </remarks>
		public AutoScaleIntervalCalculator(Scale scale, Interval autoScaleInterval)
		{
			m_scale = scale;
			m_currentAutoScaleInterval = autoScaleInterval;
		}

		private double ComputeMin(double newValue)
		{
			// A fixed minimum is returned unchanged. The stored interval is not consulted.
			if (!m_scale.IsAutoMin())
			{
				return m_scale.Min;
			}

			// Before the first value, the minimum starts at 0.
			double oldMin = m_currentAutoScaleInterval == null ? 0.0 : m_currentAutoScaleInterval.MinValue;

			// Check if expansion is needed
			double newMin;
			// Only negative values can lower the minimum. Non-negative values keep the old
			// minimum, which is 0 on the first value.
			if (newValue < 0.0)
			{
				if (m_currentAutoScaleInterval == null || newValue < oldMin)
				{
					// Expand towards negative using proportional expansion
					newMin = newValue - Math.Abs(newValue) * AutoScaleExpansionInPercent;
					newMin = MakeNice(newMin, newValue);
				}
				else
				{
					newMin = oldMin;
				}
			}
			else
			{
				newMin = oldMin;
			}

			return newMin;
		}

		static private double MakeNice(double value, double minValue)
		{
			return NiceNumberCalculator.MakeNice(value, minValue, NiceNumberCalculatorOption.AbsoluteGreaterThanMinValue);
		}

		private double AutoScaleExpansionInPercent
		{
			get
			{
				return AssemblySettings.Current.AutoScaleExpansionInPercent;
			}
		}

		private double ComputeMax(double newValue)
		{
			if (!m_scale.IsAutoMax())
			{
				return m_scale.Max;
			}

			// Before the first value, the maximum starts at 100.
			double oldMax = m_currentAutoScaleInterval == null ? 100.0 : m_currentAutoScaleInterval.MaxValue;

			double newMax;
			if (newValue > 0.0)
			{
				// Check if expansion is needed
				if (m_currentAutoScaleInterval == null || newValue > oldMax)
				{
					// Expand towards positive using proportional expansion
					newMax = newValue + Math.Abs(newValue) * AutoScaleExpansionInPercent;
					newMax = MakeNice(newMax, newValue);
				}
				else
				{
					newMax = oldMax;
				}
			}
			else if (newValue <= 0.0 && m_currentAutoScaleInterval == null)
			{
				// AutoScaling Initialization and the value is negative => reset at zero
				newMax = 0.0;
			}
			else
			{
				newMax = oldMax;
			}

			return newMax;
		}

		Interval ComputeAutoScaleInterval(double newValue)
		{
			double min = ComputeMin(newValue);
			double max = ComputeMax(newValue);

			// A first value of 0 gives min 0 and max 0, so the default range is used instead.
			if (min == max)
			{
				// Need to pick a default
				return new Interval(0.0, 100.0);
			}
			return new Interval(min, max);
		}

		/// <summary>
		/// Updates the current auto scale interval based on a new value.
		/// </summary>
		/// <param name="newValue">New value to use to update the auto scale range.</param>
		/// <returns>A status value.</returns>
		public AutoScaleCalculatorResult UpdateAutoScaleInterval(double newValue)
		{
			Interval newRange = ComputeAutoScaleInterval(newValue);

			// While uninitialized, a range equal to the default is reported as unchanged and is
			// not stored, so IsInitialized stays false.
			if (m_currentAutoScaleInterval == null && CreateDefaultInterval() == newRange ||
				(m_currentAutoScaleInterval != null && m_currentAutoScaleInterval == newRange))
				return AutoScaleCalculatorResult.IntervalNotChanged;

			m_currentAutoScaleInterval = newRange;
			return AutoScaleCalculatorResult.IntervalChanged;
		}

		Interval CreateDefaultInterval()
		{
			return new Interval(0.0, 100.0);
		}

		/// <summary>
		/// Resets the auto-scale calculator as if the calculator had just be constructed.
		/// </summary>
		public void Reset()
		{
			m_currentAutoScaleInterval = null;

			// The tree is invalidated so the gauge stops using the discarded interval.
			if (m_scale.RelatedGauge != null)
			{
				m_scale.RelatedGauge.InvalidateTree();
			}
		}

		/// <summary>
		/// Whether the auto-scale calculator has been initialized or not.
		/// </summary>
		public bool IsInitialized
		{
			get
			{
				return m_currentAutoScaleInterval != null;
			}
		}

		/// <summary>
		/// Computed auto-scale interval. If the calculator has not been initialized yet, the result is the default interval.
		/// </summary>
		public Interval AutoScaleInterval
		{
			get
			{
				if (m_currentAutoScaleInterval == null)
				{
					return CreateDefaultInterval();
				}
				return m_currentAutoScaleInterval;
			}
		}

		/// <summary>
		/// Serializes an auto-scale interval calculator.
		/// </summary>
		/// <param name="key">Serialization key.</param>
		/// <param name="bSaving">If true, the operation is a save and if false, a load operation.</param>
		/// <param name="pers">Target persist object.</param>
		/// <remarks>The auto-scale interval calculator is serialized inside a sub-container specified by key.</remarks>
		public void Serialize(string key, bool bSaving, SysaVo.WinForms.Internal.IPersistBase pers)
		{
			// The field is passed by ref so that loading replaces the stored interval.
			IntervalUtils.Serialize(key, bSaving, ref m_currentAutoScaleInterval, pers);
		}

		readonly Scale m_scale;
		private Interval m_currentAutoScaleInterval;
	}
}
