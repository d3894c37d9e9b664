using System;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Primitives;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// A closed domain of values between a minimum and a maximum. The bounds are kept ordered, so
	/// Interval(10, 0) and Interval(0, 10) are the same interval.
	/// </summary>
	[TypeConverter(typeof(IntervalTypeConverter))]
	public class Interval : IInterval
	{
		private readonly double m_minValue;
		private readonly double m_maxValue;

		/// <summary>
		/// Creates the interval between two values, given in any order.
		/// </summary>
		public Interval(double minValue, double maxValue)
		{
			m_minValue = Math.Min(minValue, maxValue);
			m_maxValue = Math.Max(minValue, maxValue);
		}

		/// <summary>
		/// Gets the lower bound.
		/// </summary>
		public double MinValue
		{
			get { return m_minValue; }
		}

		/// <summary>
		/// Gets the upper bound.
		/// </summary>
		public double MaxValue
		{
			get { return m_maxValue; }
		}

		/// <summary>
		/// A plain interval holds both of its bounds.
		/// </summary>
		protected virtual bool IsMinValueClose
		{
			get { return true; }
		}

		protected virtual bool IsMaxValueClose
		{
			get { return true; }
		}

		bool IInterval.IsMinValueClose
		{
			get { return IsMinValueClose; }
		}

		bool IInterval.IsMaxValueClose
		{
			get { return IsMaxValueClose; }
		}

		/// <summary>
		/// Tells whether the value lies in the interval; a bound belongs to it only when that end
		/// is closed.
		/// </summary>
		public bool Contains(double value)
		{
			if (value < m_minValue || value > m_maxValue)
				return false;
			if (value == m_minValue && !IsMinValueClose)
				return false;
			if (value == m_maxValue && !IsMaxValueClose)
				return false;
			return true;
		}

		public static bool operator ==(Interval lhs, Interval rhs)
		{
			if (ReferenceEquals(lhs, rhs))
				return true;
			if (ReferenceEquals(lhs, null) || ReferenceEquals(rhs, null))
				return false;
			return lhs.m_minValue == rhs.m_minValue && lhs.m_maxValue == rhs.m_maxValue;
		}

		public static bool operator !=(Interval lhs, Interval rhs)
		{
			return !(lhs == rhs);
		}

		public override bool Equals(object obj)
		{
			return this == (obj as Interval);
		}

		public override int GetHashCode()
		{
			return m_minValue.GetHashCode() ^ (m_maxValue.GetHashCode() * 31);
		}

		public override string ToString()
		{
			return string.Format("[{0}, {1}]", m_minValue, m_maxValue);
		}
	}

	/// <summary>
	/// Save and load of an interval that may be missing (null).
	/// </summary>
	internal static class IntervalUtils
	{
		private const string c_minValueKey = "MinValue";
		private const string c_maxValueKey = "MaxValue";

		/// <summary>
		/// Saves or loads the interval inside an element named by key. A null interval is saved as
		/// an element without bounds, and such an element loads back as null.
		/// </summary>
		public static void Serialize(string key, bool bSaving, ref Interval interval, IPersistBase pers)
		{
			if (bSaving)
			{
				IPersistWriter writer = (IPersistWriter)pers;
				writer.OpenElement(key);
				if (interval != null)
				{
					writer.Write(c_minValueKey, interval.MinValue);
					writer.Write(c_maxValueKey, interval.MaxValue);
				}
				writer.CloseElement();
			}
			else
			{
				IPersistReader reader = (IPersistReader)pers;
				if (!reader.OpenElement(key))
					return;
				double min = 0, max = 0;
				bool hasMin = reader.Read(c_minValueKey, ref min);
				bool hasMax = reader.Read(c_maxValueKey, ref max);
				interval = (hasMin && hasMax) ? new Interval(min, max) : null;
				reader.CloseElement();
			}
		}
	}
}
