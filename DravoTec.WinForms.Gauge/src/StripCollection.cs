using System;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// The strips of a scale. Their root nodes hang under the collection node, which the scale
	/// places below its tickmarks so the strips are drawn first.
	/// </summary>
	public abstract class StripCollection : ScaleElementCollection
	{
		internal StripCollection(Scale scale) : base(scale) { }

		/// <summary>
		/// The node that holds the strips.
		/// </summary>
		internal GraphicalNode RootNode
		{
			get { return CollectionNode; }
		}

		/// <summary>
		/// Gets the strip at the specified index.
		/// </summary>
		internal Strip GetStrip(int index)
		{
			return (Strip)List[index];
		}

		public int Add(Strip strip)
		{
			return base.Add(strip);
		}

		public void Insert(int index, Strip strip)
		{
			base.Insert(index, strip);
		}

		public void Remove(Strip strip)
		{
			base.Remove(strip);
		}

		public int IndexOf(Strip strip)
		{
			return base.IndexOf(strip);
		}

		public bool Contains(Strip strip)
		{
			return base.Contains(strip);
		}
	}

	/// <summary>
	/// The strips of a <see cref="LinearScale"/>.
	/// </summary>
	public sealed class LinearStripCollection : StripCollection
	{
		internal LinearStripCollection(LinearScale scale) : base(scale) { }

		[NotifyParentProperty(true)]
		public LinearStrip this[int index] => (LinearStrip)List[index];

		public int Add(LinearStrip strip)
		{
			return base.Add(strip);
		}

		public void AddRange(LinearStrip[] strips)
		{
			foreach (LinearStrip strip in strips)
				Add(strip);
		}

		protected override void OnValidate(object value)
		{
			base.OnValidate(value);
			if (!(value is LinearStrip))
				throw new ArgumentException("Only linear strips can be added to a linear scale.", "value");
		}
	}

	/// <summary>
	/// The strips of a <see cref="RadialScale"/>.
	/// </summary>
	public sealed class RadialStripCollection : StripCollection
	{
		internal RadialStripCollection(RadialScale scale) : base(scale) { }

		[NotifyParentProperty(true)]
		public RadialStrip this[int index] => (RadialStrip)List[index];

		public int Add(RadialStrip strip)
		{
			return base.Add(strip);
		}

		public void AddRange(RadialStrip[] strips)
		{
			foreach (RadialStrip strip in strips)
				Add(strip);
		}

		protected override void OnValidate(object value)
		{
			base.OnValidate(value);
			if (!(value is RadialStrip))
				throw new ArgumentException("Only radial strips can be added to a radial scale.", "value");
		}
	}
}
