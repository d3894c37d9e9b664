using System;
using System.Collections;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge.Primitives
{
	/// <summary>
	/// The base of the gauge's element collections. Each item is bound to the collection with its
	/// position, its root node hangs under CollectionNode in the same order, and, when the
	/// collection kind is a drawing layer of the gauge, the item gets its layer. A main object
	/// (see IMainObject) can be removed only while AllowMainObjectRemoval(true) is in force.
	/// </summary>
	[TypeConverter(typeof(ElementItemCollectionTypeConverter))]
	public abstract class ElementItemCollection : CollectionBase, IElement, IGaugeServiceProviderContainer
	{
		private readonly GraphicalNode m_collectionNode;
		private bool m_allowMainObjectRemoval;
		private object[] m_clearedItems;

		internal ElementItemCollection()
		{
			m_collectionNode = new GraphicalNode();
		}

		/// <summary>
		/// Gets the gauge the collection belongs to, or null.
		/// </summary>
		[Browsable(false)]
		public abstract BaseGauge RelatedGauge { get; }

		/// <summary>
		/// The node holding the root nodes of the items, in collection order.
		/// </summary>
		internal GraphicalNode CollectionNode
		{
			get { return m_collectionNode; }
		}

		/// <summary>
		/// Allows or forbids the removal of main objects.
		/// </summary>
		internal void AllowMainObjectRemoval(bool allow)
		{
			m_allowMainObjectRemoval = allow;
		}

		internal void InvalidateGauge()
		{
			BaseGauge gauge = RelatedGauge;
			if (gauge != null)
				gauge.InvalidateTree();
		}

		void IElement.InvalidateGauge()
		{
			InvalidateGauge();
		}

		object IGaugeServiceProviderContainer.GetProvider()
		{
			return RelatedGauge != null ? ((IGaugeServiceProviderContainer)RelatedGauge).GetProvider() : null;
		}

		#region Typed access for the derived collections

		protected internal int Add(IElementItem item)
		{
			return List.Add(item);
		}

		protected internal void Insert(int index, IElementItem item)
		{
			List.Insert(index, item);
		}

		protected internal void Remove(IElementItem item)
		{
			List.Remove(item);
		}

		internal int IndexOf(IElementItem item)
		{
			return List.IndexOf(item);
		}

		protected internal bool Contains(IElementItem item)
		{
			return List.Contains(item);
		}

		#endregion

		#region CollectionBase callbacks

		protected override void OnValidate(object value)
		{
			base.OnValidate(value);
			if (!(value is IElementItem))
				throw new ArgumentException("The item is not an element of a gauge.", "value");
		}

		/// <summary>
		/// An item belongs to one collection at a time.
		/// </summary>
		protected override void OnInsert(int index, object value)
		{
			ElementItemCollection owner = ((IElementItem)value).Collection;
			if (owner != null)
				throw new ArgumentException("The item already belongs to a collection.", "value");
			base.OnInsert(index, value);
		}

		protected override void OnInsertComplete(int index, object value)
		{
			base.OnInsertComplete(index, value);
			IElementItem item = (IElementItem)value;
			item.SetCollection(this, index);
			UpdateIndexesFrom(index + 1);
			m_collectionNode.Items.Insert(index, (GraphicalTreeItem)item.Root);
			AddToLayers(value);
			InvalidateGauge();
		}

		protected override void OnRemove(int index, object value)
		{
			CheckMainObjectRemoval(value);
			base.OnRemove(index, value);
		}

		protected override void OnRemoveComplete(int index, object value)
		{
			base.OnRemoveComplete(index, value);
			Detach(value);
			UpdateIndexesFrom(index);
			InvalidateGauge();
		}

		protected override void OnSet(int index, object oldValue, object newValue)
		{
			if (oldValue != newValue)
			{
				CheckMainObjectRemoval(oldValue);
				if (((IElementItem)newValue).Collection != null)
					throw new ArgumentException("The item already belongs to a collection.", "newValue");
			}
			base.OnSet(index, oldValue, newValue);
		}

		protected override void OnSetComplete(int index, object oldValue, object newValue)
		{
			base.OnSetComplete(index, oldValue, newValue);
			if (oldValue == newValue)
				return;
			Detach(oldValue);
			IElementItem item = (IElementItem)newValue;
			item.SetCollection(this, index);
			m_collectionNode.Items.Insert(index, (GraphicalTreeItem)item.Root);
			AddToLayers(newValue);
			InvalidateGauge();
		}

		protected override void OnClear()
		{
			foreach (object value in InnerList)
				CheckMainObjectRemoval(value);
			m_clearedItems = InnerList.ToArray();
			base.OnClear();
		}

		protected override void OnClearComplete()
		{
			base.OnClearComplete();
			object[] cleared = m_clearedItems;
			m_clearedItems = null;
			if (cleared != null)
			{
				foreach (object value in cleared)
					Detach(value);
			}
			InvalidateGauge();
		}

		#endregion

		#region Helpers

		private void CheckMainObjectRemoval(object value)
		{
			IMainObject mainObject = value as IMainObject;
			if (mainObject != null && mainObject.Main && !m_allowMainObjectRemoval)
				throw new InvalidOperationException("The main object cannot be removed.");
		}

		private void Detach(object value)
		{
			IElementItem item = (IElementItem)value;
			RemoveFromLayers(value);
			m_collectionNode.Items.Remove((GraphicalTreeItem)item.Root);
			item.SetCollection(null, -1);
		}

		private void UpdateIndexesFrom(int index)
		{
			for (int i = index; i < InnerList.Count; i++)
				((IElementItem)InnerList[i]).SetCollection(this, i);
		}

		/// <summary>
		/// Collection kinds that are gauge layers (scales, indicators, images, titles, inner
		/// gauges) give each item its layer.
		/// </summary>
		private void AddToLayers(object value)
		{
			BaseGauge gauge = RelatedGauge;
			if (gauge != null && gauge.Layers != null)
				gauge.Layers.AddCollectionItem(value, GetType());
		}

		private void RemoveFromLayers(object value)
		{
			BaseGauge gauge = RelatedGauge;
			if (gauge != null && gauge.Layers != null)
				gauge.Layers.RemoveCollectionItem(value, GetType());
		}

		#endregion
	}
}
