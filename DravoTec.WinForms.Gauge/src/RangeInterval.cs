using System;
using System.Collections;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// A part of a scale interval that belongs to one range: a section covering it, or the scale
	/// itself where no section does.
	/// </summary>
	internal class RangeInterval : Interval
	{
		private readonly IRange m_baseRange;
		private readonly bool m_isMinValueClose;
		private readonly bool m_isMaxValueClose;

		/// <summary>
		/// The whole scale, closed where the scale is.
		/// </summary>
		public RangeInterval(Scale scale)
			: this(scale, scale.MinValue, scale.MaxValue)
		{
		}

		/// <summary>
		/// A part of the given range; each end is closed when it is an end of the range that the
		/// range holds, and open inside the range.
		/// </summary>
		public RangeInterval(IRange baseRange, double minValue, double maxValue)
			: this(baseRange, minValue, maxValue,
				Math.Min(minValue, maxValue) != baseRange.MinValue || baseRange.IsMinValueClose,
				Math.Max(minValue, maxValue) != baseRange.MaxValue || baseRange.IsMaxValueClose)
		{
		}

		public RangeInterval(IRange baseRange, double minValue, double maxValue, bool isMinValueClose, bool isMaxValueClose)
			: base(minValue, maxValue)
		{
			if (baseRange == null)
				throw new ArgumentNullException("baseRange");
			m_baseRange = baseRange;
			m_isMinValueClose = isMinValueClose;
			m_isMaxValueClose = isMaxValueClose;
		}

		/// <summary>
		/// Gets the range this part belongs to.
		/// </summary>
		public IRange BaseRange
		{
			get { return m_baseRange; }
		}

		protected override bool IsMinValueClose
		{
			get { return m_isMinValueClose; }
		}

		protected override bool IsMaxValueClose
		{
			get { return m_isMaxValueClose; }
		}
	}

	/// <summary>
	/// An ordered list of range intervals.
	/// </summary>
	internal sealed class RangeIntervalCollection : IEnumerable
	{
		private readonly ArrayList m_items = new ArrayList();

		public int Add(RangeInterval interval)
		{
			return m_items.Add(interval);
		}

		public int Count
		{
			get { return m_items.Count; }
		}

		public RangeInterval this[int index]
		{
			get { return (RangeInterval)m_items[index]; }
		}

		public IEnumerator GetEnumerator()
		{
			return m_items.GetEnumerator();
		}
	}

	/// <summary>
	/// Cuts a base interval into the parts covered by ranges. Ranges later in the list lie on top
	/// of earlier ones, so where two ranges overlap the later one owns the values; the values no
	/// range covers stay with the base interval's range.
	/// </summary>
	internal sealed class RangeIntervalBuilder
	{
		private readonly RangeInterval m_baseInterval;
		private readonly IRange[] m_ranges;

		public RangeIntervalBuilder(RangeInterval baseInterval, IRange[] ranges)
		{
			if (baseInterval == null)
				throw new ArgumentNullException("baseInterval");
			m_baseInterval = baseInterval;
			m_ranges = ranges ?? new IRange[0];
		}

		/// <summary>
		/// Returns the parts in ascending order; consecutive parts owned by the same range are
		/// merged. A bound shared by two parts belongs to the part whose range holds it.
		/// </summary>
		public RangeIntervalCollection CreateIntervals()
		{
			double min = m_baseInterval.MinValue;
			double max = m_baseInterval.MaxValue;
			IInterval baseBounds = m_baseInterval;

			// Every range bound inside the base interval is a cut point.
			ArrayList cuts = new ArrayList();
			cuts.Add(min);
			cuts.Add(max);
			foreach (IRange range in m_ranges)
			{
				if (range == null)
					continue;
				if (range.MinValue > min && range.MinValue < max)
					cuts.Add(range.MinValue);
				if (range.MaxValue > min && range.MaxValue < max)
					cuts.Add(range.MaxValue);
			}
			cuts.Sort();

			RangeIntervalCollection result = new RangeIntervalCollection();

			if (min == max)
			{
				IRange pointOwner = GetPointOwner(min);
				result.Add(new RangeInterval(pointOwner, min, max, true, true));
				return result;
			}

			IRange currentOwner = null;
			double currentStart = min;
			double previous = min;
			foreach (double cut in cuts)
			{
				if (cut == previous)
					continue;
				IRange owner = GetSegmentOwner(previous, cut);
				if (currentOwner != null && owner != currentOwner)
				{
					result.Add(CreatePart(currentOwner, currentStart, previous));
					currentStart = previous;
				}
				currentOwner = owner;
				previous = cut;
			}
			if (currentOwner != null)
				result.Add(CreatePart(currentOwner, currentStart, max));

			return result;
		}

		private RangeInterval CreatePart(IRange owner, double start, double end)
		{
			IInterval baseBounds = m_baseInterval;
			// A bound belongs to the part whose range holds it; the base range holds the ends of
			// the base interval only where the base interval is closed.
			bool startClose = GetPointOwner(start) == owner &&
				(owner != m_baseInterval.BaseRange || start != m_baseInterval.MinValue || baseBounds.IsMinValueClose);
			bool endClose = GetPointOwner(end) == owner &&
				(owner != m_baseInterval.BaseRange || end != m_baseInterval.MaxValue || baseBounds.IsMaxValueClose);
			return new RangeInterval(owner, start, end, startClose, endClose);
		}

		/// <summary>
		/// The top-most range covering the open segment between two cut points.
		/// </summary>
		private IRange GetSegmentOwner(double start, double end)
		{
			for (int i = m_ranges.Length - 1; i >= 0; i--)
			{
				IRange range = m_ranges[i];
				if (range != null && range.MinValue <= start && end <= range.MaxValue && range.MinValue < range.MaxValue)
					return range;
			}
			return m_baseInterval.BaseRange;
		}

		/// <summary>
		/// The top-most range holding the value, ends included only where the range closes them;
		/// otherwise the base range.
		/// </summary>
		private IRange GetPointOwner(double value)
		{
			for (int i = m_ranges.Length - 1; i >= 0; i--)
			{
				IRange range = m_ranges[i];
				if (range == null)
					continue;
				if ((value > range.MinValue && value < range.MaxValue) ||
					(value == range.MinValue && range.IsMinValueClose) ||
					(value == range.MaxValue && range.IsMaxValueClose))
					return range;
			}
			return m_baseInterval.BaseRange;
		}
	}
}
