using System;

namespace DravoTec.WinForms.Gauge.Primitives
{
	/// <summary>
	/// A collection of elements that live on one scale (sections, indicators). Inserted elements
	/// get the scale as their parent scale and lose it again when removed.
	/// </summary>
	public abstract class ScaleElementCollection : ElementItemCollection
	{
		private readonly Scale m_scale;

		internal ScaleElementCollection(Scale scale)
		{
			m_scale = scale;
		}

		/// <summary>
		/// Gets the scale that owns the collection.
		/// </summary>
		internal Scale RelatedScale
		{
			get { return m_scale; }
		}

		/// <summary>
		/// Gets the gauge of the owning scale.
		/// </summary>
		public override BaseGauge RelatedGauge
		{
			get { return m_scale != null ? m_scale.RelatedGauge : null; }
		}

		protected override void OnValidate(object value)
		{
			base.OnValidate(value);
			if (!(value is IScaleElement))
				throw new ArgumentException("The item is not an element of a scale.", "value");
		}

		protected override void OnInsertComplete(int index, object value)
		{
			// The parent scale is set first, so the item already knows its gauge when it is
			// placed in the layers.
			((IScaleElement)value).ParentScale = m_scale;
			base.OnInsertComplete(index, value);
		}

		protected override void OnRemoveComplete(int index, object value)
		{
			base.OnRemoveComplete(index, value);
			((IScaleElement)value).ParentScale = null;
		}

		protected override void OnSetComplete(int index, object oldValue, object newValue)
		{
			if (oldValue != newValue)
				((IScaleElement)newValue).ParentScale = m_scale;
			base.OnSetComplete(index, oldValue, newValue);
			if (oldValue != newValue)
				((IScaleElement)oldValue).ParentScale = null;
		}

		protected override void OnClear()
		{
			m_cleared = new object[Count];
			InnerList.CopyTo(m_cleared);
			base.OnClear();
		}

		protected override void OnClearComplete()
		{
			base.OnClearComplete();
			if (m_cleared != null)
			{
				foreach (object value in m_cleared)
					((IScaleElement)value).ParentScale = null;
				m_cleared = null;
			}
		}

		private object[] m_cleared;
	}
}
