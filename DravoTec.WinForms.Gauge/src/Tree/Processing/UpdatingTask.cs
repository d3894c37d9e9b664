/*
 * Runs the update pass: every visited node and leaf gets OnUpdate with its context transform, the
 * graphics and the tree. Nodes can then request extra passes through OnPostUpdate. When the node
 * registered for optimized invalidation is reached, the hit-test paths of its leaves are recorded
 * from before the update, and SaveCurrentRegions is called for it. Each leaf updated afterwards
 * adds its new paths and its shadow path.
 */
using System.Collections;
using System.Drawing.Drawing2D;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree.Processing
{
	internal class UpdatingTask : IProcessingTask
	{
		/// <summary>
		/// Maps a node to the iteration number of its next post-update. Entries are never removed,
		/// so counts persist for the task's lifetime.
		/// </summary>
		readonly Hashtable m_nodesRequestingAnotherUpdate = new Hashtable();
		readonly Hashtable m_nodesRequestingOnlyOneUpdate = new Hashtable();

		IGraphicsEx m_g;
		GraphicalTree m_tree;
		IInvalidatedPairedRegionCollection m_invalidatedRegions;

        /// <summary>
        /// The real region collection is used only when the strategy defers to the settings and the
        /// optimized invalidation flag is set. Otherwise the empty collection is used.
        /// </summary>
        public UpdatingTask(IGraphicsEx g, InvalidatedRegionStategyType strategyType, GraphicalTree tree)
		{
			m_g = g;
			m_tree = tree;

            if (strategyType == InvalidatedRegionStategyType.UseStrategyDefinedInSettings &&
                (AssemblySettings.Current.PerformanceSettings & PerformanceSettings.OptimizedInvalidation) != 0)
            {
                m_invalidatedRegions = new InvalidatedPairedRegionCollection();
            }
            else
            {
                m_invalidatedRegions = new EmptyInvalidatedPairedRegionCollection();
            }
		}

        private void ProcessTreeItem(GraphicalTreeItem treeItem, IProcessingContext context)
        {
            treeItem.OnUpdate(new UpdateEventArgs(context.Transform, m_g, m_tree));
        }

		bool IProcessingTask.ProcessTreeNode(GraphicalNode parentNode, IProcessingContext context, TreeProcessor processor)
		{              
            // Check the node if should update node.
			if (!ShouldUpdateNode(parentNode))
			{
				return false;
			}

			// Before the update runs, the old paths of every leaf under the registered node are
			// recorded, using the transforms still held by their contexts.
			if (processor.CurrentSubTreeRegisteredForOptimizedInvalidation == parentNode)
			{
				UpdateInvalidatedRegion(parentNode, processor);
				m_invalidatedRegions.SaveCurrentRegions(parentNode);
			}

            ProcessTreeItem(parentNode, context);

            if (parentNode.IsTransformDirty)
			{
				// A transform changed by OnUpdate must be reflected in the context before the
				// children use it.
				context.ReadjustCurrentTransform();
			}

            parentNode.ResetTransformDirtyFlag();

			// Returning Visible stops the processor from walking the children of a hidden node.
			return parentNode.Visible;
		} 

        // Check the node if should update node.
		bool ShouldUpdateNode(GraphicalNode node)
		{
            return true;
		}

		int GetPostUpdateCount(GraphicalNode node)
		{
			// The first post-update is iteration 1. After one request for another update, the
			// table holds 2, then 3, and so on.
			int result = 1;
			if (m_nodesRequestingAnotherUpdate.ContainsKey(node))
			{
				result = (int)m_nodesRequestingAnotherUpdate[node];
			}
			return result;
		}

		bool IProcessingTask.PostProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor)
		{
			if (!ShouldUpdateNode(node))
			{
				return false;
			}

			if (node.UpdateOnlyOnce)
			{
				m_nodesRequestingOnlyOneUpdate[node] = null;
			}

			int iteration = GetPostUpdateCount(node);

			PostUpdateEventArgs args = new PostUpdateEventArgs(context.Transform, m_g, m_tree, iteration);
			node.OnPostUpdate(args);
            // A transform changed in OnPostUpdate is pushed into the context of this node and of
            // every descendant.
            if (node.IsTransformDirty)
			{
				CascadeReadjusting(node, processor.Contexts);
				node.ResetTransformDirtyFlag();
			}

			if (args.UpdateAgain)
			{
				if (m_nodesRequestingAnotherUpdate.ContainsKey(node))
				{
					m_nodesRequestingAnotherUpdate[node] = (int)m_nodesRequestingAnotherUpdate[node] + 1;
				}
				else
				{
					m_nodesRequestingAnotherUpdate[node] = 2;
				}
			}

			// Returning true makes the processor run this node's pass again with the next
			// iteration number.
			return args.UpdateAgain;
		}

        private void CascadeReadjusting(GraphicalNode node, ProcessingContextCache cache)
		{
			cache[node].ReadjustCurrentTransform();
			foreach (GraphicalTreeItem item in node.Items)
			{
				cache[item].ReadjustCurrentTransform();
				if (item is GraphicalNode) CascadeReadjusting((GraphicalNode)item, cache);
			}
		}

		private void UpdateInvalidatedRegion(GraphicalTreeItem item, TreeProcessor processor)
		{
			if (item is GraphicalNode)
			{
				GraphicalNode node = (GraphicalNode)item;
				foreach (GraphicalTreeItem subitem in node.Items)
				{
					UpdateInvalidatedRegion(subitem, processor);
				}
			}
			else
			{
				// Any item that is not a node is treated as a leaf.
				GraphicalLeaf leaf = (GraphicalLeaf)item;
				foreach (GraphicsPath path in leaf.HitTestPaths)
				{
				    m_invalidatedRegions.UpdateRegion(processor.CurrentSubTreeRegisteredForOptimizedInvalidation, path, processor.Contexts[leaf].Transform);
				}
			}
		}

		void IProcessingTask.ProcessLeaf(GraphicalLeaf leaf, IProcessingContext context, TreeProcessor processor)
		{
			// Leaves are updated before their paths are read, so the collection gets the paths
			// from after this update.
			ProcessTreeItem(leaf, context);

			if (processor.CurrentSubTreeRegisteredForOptimizedInvalidation != null)
			{
				foreach (GraphicsPath path in leaf.HitTestPaths)
				{
				    m_invalidatedRegions.UpdateRegion(processor.CurrentSubTreeRegisteredForOptimizedInvalidation, path, context.Transform);
				}
                GraphicsPath shadowPath = leaf.HitTestShadowPath;
                if (shadowPath != null)
                {
                    m_invalidatedRegions.UpdateRegion(processor.CurrentSubTreeRegisteredForOptimizedInvalidation, shadowPath, context.Transform);
                }
			}
		}

		public TreeProcessor CreateProcessor(ProcessingContextCache contexts)
		{
			TreeProcessorConfiguration conf = new TreeProcessorConfiguration(contexts, this);

			// Updating ignores clipping, so no clipping regions are built for leaves.
			conf.IgnoreClipping = conf.IgnorePass = true;
            
			return new TreeProcessor(conf);
		}

		public enum InvalidatedRegionStategyType
		{
			NoStrategy = 0,
			UseStrategyDefinedInSettings = 1
		}

		public IInvalidatedPairedRegionCollection InvalidatedRegions
		{
			get
			{
				return m_invalidatedRegions;
			}
		}
	}
}
