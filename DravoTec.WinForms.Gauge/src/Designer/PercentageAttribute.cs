using System;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer {
	/// <summary>
	/// Defines a percentage editor.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property), System.Reflection.Obfuscation(Exclude=true)]
	internal class PercentageAttribute : Attribute, IPercentageAttribute {
		/// <summary>
		/// Bounds and precision are fixed at construction and checked so that min &lt; max and
		/// precision can show both bounds.
		/// </summary>
		private readonly float m_min;
		private readonly float m_max;
		private readonly int m_precision;

		/// <summary>
		/// Initializes a new instance of this class with the given minimum, maximum and precision.
		/// </summary>
		/// <param name="min">The minimum of the related percentage.</param>
		/// <param name="max">The maximum of the related percentage.</param>
		/// <param name="precision">The number of digit to use in the percentage editor.</param>
		/// <exception cref="ArgumentException">When the given minimum is not less than the maximum, when the given precision is negative or too low for the bounds.</exception>
		public PercentageAttribute(float min, float max, int precision) {
			if(min >= max) {
				// Thrown whenever min >= max, even though the message wording says the opposite.
				throw new ArgumentException("The min value should be greater than the max.");
			}
			if(precision < 0) {
				throw new ArgumentException("The precision should be greater than or equal to zero.");
			}
			// GetDecimalCount turns only negative results of GetDecimalsCount into decimal counts;
			// zero or positive results count as 0.
			var minPrecision = GetDecimalCount(min);
			var maxPrecision = GetDecimalCount(max);
			if(minPrecision > precision || maxPrecision > precision) {
				throw new ArgumentException("The precision is too low for the min or max arguments.");
			}
			this.m_max = max;
			this.m_min = min;
			this.m_precision = precision;
		}

		/// <summary>
		/// Initializes a new instance of this class with the given minimum and maximum. The precision will be derived from the given bounds.
		/// </summary>
		/// <param name="min">The minimum of the related percentage.</param>
		/// <param name="max">The maximum of the related percentage.</param>
		/// <exception cref="ArgumentException">When the given minimum is greater than the maximum.</exception>
		public PercentageAttribute(float min, float max) : this(min, max, Math.Abs(Math.Min(ShareUtils.GetDecimalsCount(min), ShareUtils.GetDecimalsCount(max)))) {}
		
		private static int GetDecimalCount(float value) {
			
			return Math.Abs(Math.Min(0, ShareUtils.GetDecimalsCount(value)));
		}

		/// <summary>
		/// Gets the minimum value.
		/// </summary>
		/// <value>The minimum value.</value>
		public float Min { get { return this.m_min; } }

		/// <summary>
		/// Gets the maximum value.
		/// </summary>
		/// <value>The maximum value.</value>
		public float Max { get { return this.m_max; } }

		/// <summary>
		/// Gets the number of decimal to display.
		/// </summary>
		/// <value>the number of decimal to display.</value>
		public int Precision { get { return this.m_precision; } }
	}
}
