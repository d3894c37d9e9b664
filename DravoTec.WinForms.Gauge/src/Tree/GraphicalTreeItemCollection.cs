using System;
using System.Collections;
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge.Tree
{
	/// <summary>
	/// GraphicalTreeItemCollection contains all the GraphicalTreeItem's children of GraphicalNode.
	/// </summary>
	internal sealed class GraphicalTreeItemCollection : CollectionBase
	{
		private readonly GraphicalNode m_parent;

		public GraphicalTreeItemCollection(GraphicalNode parent)
		{
			m_parent = parent;
		}

		public GraphicalTreeItem this[int index]
		{
			get
			{
				return (GraphicalTreeItem) List[index];
			}
		}

		public int IndexOf(GraphicalTreeItem item)
		{
			return List.IndexOf(item);
		}

		
		/// <summary>
		/// Called when an item has been inserted to the collection.
		/// </summary>
		/// <param name="index">The index as which it has been inserted.</param>
		/// <param name="obj">The added item.</param>
		protected override void OnInsertComplete(int index, object obj)
		{
			// Inserting an item makes this collection's owner node its parent.
			GraphicalTreeItem item = (GraphicalTreeItem) obj;
			item.Parent = m_parent;

			//Call base
			base.OnInsertComplete (index, obj);
		}


		/// <summary>
		/// Called when an item has been removed from the collection.
		/// </summary>
		/// <param name="index">The index on which it has been removed.</param>
		/// <param name="obj">The removed item.</param>
		protected override void OnRemoveComplete(int index, object obj)
		{
			GraphicalTreeItem item = (GraphicalTreeItem) obj;
			// Removal also disposes the item, so an item cannot be moved to another node by
			// removing and re-adding it.
			item.Parent = null;
			item.Dispose();

			//Call base
			base.OnRemoveComplete (index, obj);
		}

		/// <summary>
		/// Remove all the items in this collection.
		/// </summary>
		protected override void OnClear()
		{
			// Removes items one at a time so that each one goes through OnRemoveComplete and is
			// unparented and disposed, which a bulk clear would skip.
			while (Count > 0)
			{
				RemoveAt(0);
			}

			//Call base
			base.OnClear ();
		}

		public void Insert(int index, GraphicalTreeItem child)
		{
			List.Insert(index, child);
		}

		public void Add(IGraphicalTreeItem child)
		{
			// Null items are dropped silently and never become children.
			if (child is NullGraphicalTreeItem)
				return;

			List.Add(child);
		}

		public void Remove(GraphicalTreeItem child)
		{
			List.Remove(child);
		}
	}
}
