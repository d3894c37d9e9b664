using System;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// The indicators of a scale. Only the indicator types that fit the kind of scale are
	/// accepted (needles and markers on a radial scale, fillers and markers on a linear scale).
	/// </summary>
	[TypeConverter(typeof(IndicatorCollectionTypeConverter))]
	public sealed class IndicatorCollection : ScaleElementCollection
	{
		internal IndicatorCollection(Scale scale) : base(scale) { }

		/// <summary>
		/// Gets the indicator at the specified index.
		/// </summary>
		[NotifyParentProperty(true)]
		public Indicator this[int index] => (Indicator)List[index];

		/// <summary>
		/// Adds the indicator at the end of the collection and returns its index.
		/// </summary>
		public int Add(Indicator indicator)
		{
			return base.Add(indicator);
		}

		/// <summary>
		/// Adds the indicators at the end of the collection.
		/// </summary>
		public void AddRange(Indicator[] indicators)
		{
			foreach (Indicator indicator in indicators)
				Add(indicator);
		}

		/// <summary>
		/// Inserts the indicator at the specified position.
		/// </summary>
		public void Insert(int index, Indicator indicator)
		{
			base.Insert(index, indicator);
		}

		/// <summary>
		/// Removes the indicator; the main indicator can be removed only while main object removal
		/// is allowed.
		/// </summary>
		public void Remove(Indicator indicator)
		{
			base.Remove(indicator);
		}

		public int IndexOf(Indicator indicator)
		{
			return base.IndexOf(indicator);
		}

		public bool Contains(Indicator indicator)
		{
			return base.Contains(indicator);
		}

		/// <summary>
		/// Tells whether indicators of the given type can be placed on the owning scale.
		/// </summary>
		public bool IsValidType(Type indicatorType)
		{
			if (indicatorType == null || RelatedScale == null)
				return false;
			foreach (Type validType in GaugeUtils.GetValidIndicatorTypes(RelatedScale.GetType()))
			{
				if (validType.IsAssignableFrom(indicatorType))
					return true;
			}
			return false;
		}

		protected override void OnValidate(object value)
		{
			base.OnValidate(value);
			if (!(value is Indicator) || !IsValidType(value.GetType()))
				throw new ArgumentException("The type of the indicator is not valid for this scale.", "value");
		}
	}
}
