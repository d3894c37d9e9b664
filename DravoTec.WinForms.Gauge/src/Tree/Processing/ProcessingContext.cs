/*
 * Keeps per-item processing state for the tree processor: each ProcessingContext holds a
 * cumulative transform built from its parent's context and an optional clipping region.
 * ProcessingContextCache creates contexts lazily per tree item and seeds the root with a
 * RootProcessingContext around the initial transform. Building a context fetches its parent's
 * context through the cache first, so asking for a deep item creates the whole chain up to the
 * root. The cache owns every context and disposes them when items are removed or when it is
 * disposed.
 */
using System.Collections;
using System.Drawing.Drawing2D;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree.Processing
{
	internal class ProcessingContext: IProcessingContext, System.IDisposable
	{
		private System.Drawing.Drawing2D.Matrix m_transform;
		private System.Drawing.Region m_clippingRegion;
		/// <summary>
		/// Tells "no clipping chosen" apart from "not set yet": DefineClippingRegion(null) leaves
		/// the region null but marks it defined.
		/// </summary>
		private bool m_clippingRegionDefined;
		private readonly GraphicalTreeItem m_item;
		private readonly ProcessingContextCache m_cache;

		public ProcessingContext(ProcessingContextCache cache, GraphicalTreeItem item)
		{
			m_item = item;
			m_cache = cache;
			m_clippingRegionDefined = false;

			ReadjustCurrentTransform();
		}

		public void Dispose()
		{
			if (m_transform != null)
			{
				m_transform.Dispose();
			}

			if (m_clippingRegion != null)
			{
				m_clippingRegion.Dispose();
			}
		}

        #region IProcessingContext Members

		public GraphicalTreeItem Item
		{
			get { return m_item; }
		}

		public System.Drawing.Drawing2D.Matrix Transform
		{
			get { return m_transform; }
		}

		private IProcessingContext GetParentContext()
		{
			return m_cache[m_item.Parent];
		}

		/// <summary>
		/// The parent context comes through the cache, which creates it if missing; the item then
		/// adds its own transform onto the copy of the parent's.
		/// </summary>
		public void ReadjustCurrentTransform()
		{
			// Each context owns its own matrix, so the old one is disposed before being replaced.
			if (m_transform != null)
			{
				m_transform.Dispose();
			}
			m_transform = GetParentContext().Transform.Clone();
            m_item.ComputeTransform(m_transform);
		}

		public bool IsTransformDefined
		{
			get { return m_transform != null; }
		}

		public System.Drawing.Region ClippingRegion
		{
			get { return m_clippingRegion; }
		}

		public void DefineClippingRegion(System.Drawing.Region value)
		{
			// A copy is stored, so the caller keeps ownership of the region it passed.
			m_clippingRegion = value == null ? null : value.Clone();
			m_clippingRegionDefined = true;
		}

		public bool IsClippingRegionDefined
		{
			get { return m_clippingRegionDefined; }
		}

		#endregion
	}

	internal class ProcessingContextCache : System.IDisposable
	{
		private readonly Hashtable m_hash;
		private readonly GraphicalTree m_tree;

		public ProcessingContextCache(GraphicalTree tree, System.Drawing.Drawing2D.Matrix initialTransform)
		{
			m_hash = new Hashtable();
		    m_tree = tree;

			// The root gets its context up front, so lookups climbing through parents stop at it
			// instead of asking for the root's parent.
			m_hash[m_tree.RootNode] = new RootProcessingContext(tree, initialTransform);
		}

		public System.Drawing.Drawing2D.Matrix InitialTransform
		{
            get { return this.RootProcessingContext.Transform; }
		}

		public bool ContainsItem(GraphicalTreeItem item)
		{
			return m_hash.ContainsKey(item);
		}

		public IProcessingContext RootProcessingContext
		{
			get { return this[m_tree.RootNode]; }
		}

		public IProcessingContext this[GraphicalTreeItem item]
		{
			get
			{
				// A missing entry comes back null from the Hashtable and is created and stored on
				// first access, so reading this indexer can grow the cache.
				IProcessingContext context = (IProcessingContext) m_hash[item];
				if (context == null)
				{
					context = new ProcessingContext(this, item);
					m_hash[item] = context;
				}
				return context;
			}
		}

		#region IDisposable Members

		public void Dispose()
		{
			foreach (DictionaryEntry de in m_hash)
			{
				((IProcessingContext)de.Value).Dispose();
			}
			m_hash.Clear();
		}

		#endregion

		public int Count
		{
			get
			{
				return m_hash.Count;
			}
		}

		/// <summary>
		/// Removes the item and, for a node, all its descendants depth-first, children before their
		/// parent; items without a context are ignored.
		/// </summary>
		public void Remove(GraphicalTreeItem itemToRemove)
		{
			if (itemToRemove is GraphicalNode)
			{
				GraphicalNode node = (GraphicalNode)itemToRemove;
				foreach(GraphicalTreeItem item in node.Items)
				{
					Remove(item);
				}
			}
			RemoveDirectly(itemToRemove);
		}

		internal void RemoveDirectly(GraphicalTreeItem itemToRemove)
		{
			IProcessingContext context = (IProcessingContext) m_hash[itemToRemove];
			if (context != null)
			{
				context.Dispose();
				m_hash.Remove(itemToRemove);
			}
		}

		internal ICollection ContextKeys
		{
			get { return m_hash.Keys; }
		}
	}
}
