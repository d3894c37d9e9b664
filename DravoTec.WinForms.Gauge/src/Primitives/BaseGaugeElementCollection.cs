namespace DravoTec.WinForms.Gauge.Primitives
{
	using System;

	/// <summary>
	/// Implements a collection of BaseGaugeElement.
	/// </summary>
	public abstract class BaseGaugeElementCollection
		: ElementItemCollection
	{

		#region Private fields
		/// <summary>
		/// The gauge passed in at construction, assigned to each element inserted.
		/// </summary>
		private BaseGauge m_gauge;
		#endregion

		#region Constructors
		internal BaseGaugeElementCollection(BaseGauge gauge)
		{
			m_gauge = gauge;
		}
		#endregion

		#region Public properties
		/// <summary>
		/// Gets the parent Gauge.
		/// </summary>
		public override BaseGauge RelatedGauge
		{
			get
			{
				return m_gauge;
			}
		}
		#endregion

		#region Protected properties
		/// <summary>
		/// Called after the insertion of new item into the collection.
		/// </summary>
		/// <param name="index">Index of the inserted object.</param>
		/// <param name="value">Inserted item.</param>
		protected override void OnInsertComplete(int index, object value)
		{
			// The parent gauge is set before any annotation computes its preferred location, which
			// may depend on it.
			ConfigureElementParentGauge((IBaseGaugeElement) value, m_gauge);
			
			if(value is Annotation)
			{
				(value as Annotation).SetPreferredLocation();
			}

			base.OnInsertComplete(index, value);
		}

		/// <summary>
		/// Called after the removal of an item from the collection.
		/// </summary>
		/// <param name="index">Index of the removed object.</param>
		/// <param name="value">Removed item.</param>
		protected override void OnRemoveComplete(int index, object value)
		{
			// Clears the removed element's parent so it no longer refers to this gauge.
			ConfigureElementParentGauge((IBaseGaugeElement) value, null);
			base.OnRemoveComplete(index, value);
		}
		#endregion

		#region Private methods
		/// <summary>
		/// Configures the parent gauge of an Element.
		/// </summary>
		/// <param name="element">An Element.</param>
		/// <param name="gauge">The new parent gaue.</param>
		protected void ConfigureElementParentGauge(IBaseGaugeElement element, BaseGauge gauge)
		{
			element.ParentGauge = gauge;
		}
		#endregion
	}
}
