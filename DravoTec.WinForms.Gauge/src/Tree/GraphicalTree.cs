/*
 * Owns a gauge's graphical tree: a synthetic root holding the given node, a per-node processing
 * context cache, a local image cache and the regions last invalidated. Update runs an updating
 * pass that builds the contexts. Draw, FindLeaf, ComputeBoundingBoxes and ComputeRelativeTransform
 * then read those contexts. Invalidate either reprocesses only the changed node's parent branch
 * and repaints its area, or discards all contexts and flags the tree for a new Update. A resize of
 * the rendering system or a completed clear of the resource library causes a full invalidation.
 */
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Tree.Processing;
using SysaVo.WinForms.Internal;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal class GraphicalTree : IDisposable
	{
		GraphicalNode m_rootNode;
		ContextRenderingSystem m_renderingSystem;
		DravoTec.WinForms.Gauge.Tree.Processing.ProcessingContextCache m_contexts;
		LocalImageCache m_cache;
		bool m_callToDraw;
		IInvalidatedPairedRegionCollection m_currentInvalidatedPairedRegions;
		/// <summary>
		/// Raised at the start of every Invalidate call, and a handler can set Skip on the
		/// arguments to cancel it.
		/// </summary>
		public event GraphicalTreeInvalidateHandler BeforeInvalidate;

		public GraphicalTree(ContextRenderingSystem renderingSystem, GraphicalNode node, GaugeLayers layers)
			: this(renderingSystem, node)
		{
            this.GaugeLayers = layers;
		}

        /// <summary>
        /// True until an updating or drawing pass has run. While it is set, FindLeaf returns
        /// nothing and Invalidate always takes the full path.
        /// </summary>
        bool m_needToUpdateTree = true;

		public GraphicalTree(ContextRenderingSystem renderingSystem, GraphicalNode node)
		{
			// The synthetic root points back at this tree and starts a new tree, so the caller's
			// node is processed as its only child.
			m_rootNode = new GraphicalNode();
            m_rootNode.UnderlyingElement = this;
			m_rootNode.Items.Add(node);
			m_rootNode.StartNewTree = true;
            
			m_renderingSystem = renderingSystem;
			m_cache = new LocalImageCache();
			m_renderingSystem.Resize += new EventHandler(renderingSystem_Resize);
			DravoTec.WinForms.Gauge.Customization.ResourceLibrary.Current.ClearComplete += new EventHandler(CurrentResourceLibrary_ClearCompleted);
		}

		void CurrentResourceLibrary_ClearCompleted(object sender, EventArgs e)
		{
			Invalidate(null);
		}


		#region IDisposable Membres

		public void Dispose()
		{
			// Removing a newly created delegate works because delegates compare equal by target
			// and method, so this detaches the handlers added in the constructor.
			m_renderingSystem.Resize -= new EventHandler(renderingSystem_Resize);
			DravoTec.WinForms.Gauge.Customization.ResourceLibrary.Current.ClearComplete -= new EventHandler(CurrentResourceLibrary_ClearCompleted);
   
			DisposeContexts();
			m_cache.Dispose();
			// Assigning null through the property disposes the stored regions.
			CurrentInvalidatePairedRegions = null;
			m_rootNode.Dispose();
		}

		#endregion

		public ContextRenderingSystem RenderingSystem
		{
			get
			{
				return m_renderingSystem;
			}
		}

		public LocalImageCache Cache
		{
			get
			{
				return m_cache;
			}
		}

		public GraphicalNode RootNode
		{
			get
			{
				return m_rootNode;
			}
		}

        public GaugeLayers GaugeLayers { get; set; }

		private void DisposeContexts()
		{
			if (m_contexts != null)
			{
				m_contexts.Dispose();
				m_contexts = null;
			}
		}

		private void renderingSystem_Resize(object sender, EventArgs e)
		{
			this.Invalidate(null);
		}

		private bool UseOptimizedInvalidation
		{
			get
			{
				// Both the assembly-wide performance flag and the rendering context's support are
				// required.
				return (AssemblySettings.Current.PerformanceSettings & PerformanceSettings.OptimizedInvalidation) != 0 && m_renderingSystem.RenderingContext.SupportOptimizedInvalidation;
			}
		}


		/// <summary>
		/// Depth-first: adds the item, then recurses into each child when the item is a node.
		/// </summary>
		private void GetNodesToInvalidate(GraphicalTreeItem rootNode, List<GraphicalTreeItem> itemsToInvalidate)
		{
			itemsToInvalidate.Add(rootNode);
			if (rootNode is GraphicalNode)
			{
				GraphicalNode node = (GraphicalNode)rootNode;
				foreach(GraphicalTreeItem item in node.Items)
				{
					GetNodesToInvalidate(item, itemsToInvalidate);
				}
			}
		}

		/// <summary>
		/// Invalidates.
		/// </summary>
		public void Invalidate(GraphicalNode invalidatedNode)
		{
			// Handlers run first and may cancel the call through Skip. A null node requests the
			// full path.
			GraphicalTreeInvalidateArgs e = new GraphicalTreeInvalidateArgs(invalidatedNode);

			if (BeforeInvalidate != null)
			{
				BeforeInvalidate(this, e);
			}

			if (e.Skip)
			{
				return;
			}

			// The partial path needs a specific node and contexts left by an earlier pass.
			// Otherwise everything is repainted and rebuilt.
			if (UseOptimizedInvalidation && invalidatedNode != null && !m_needToUpdateTree)
			{
				// specific node invalidation
				// only process branches that are invalid and invalidate specific areas

				IGraphicsEx g = null;

				try
				{
					List<GraphicalTreeItem> nodesToProcess = new List<GraphicalTreeItem>();
					
					// the parent of the node and all of its children are collected, their contexts are discarded after processing
					GetNodesToInvalidate(invalidatedNode.Parent, nodesToProcess);
					
					// treeprocessing on specific node
					g = m_renderingSystem.RenderingContext.CreateInvalidationGraphics();

					UpdatingTask task = new UpdatingTask(g, UpdatingTask.InvalidatedRegionStategyType.UseStrategyDefinedInSettings, this);
					// The node carries this flag only while its parent's branch is reprocessed.
					invalidatedNode.RegisterForOptimizedInvalidation = true;

					task.CreateProcessor(m_contexts).ProcessTree(invalidatedNode.Parent);
					invalidatedNode.RegisterForOptimizedInvalidation = false;

					// The task either reports that everything must be repainted or supplies one
					// rectangle covering the changed regions.
					if (task.InvalidatedRegions.NeedToInvalidateAll)
					{
						m_renderingSystem.RenderingContext.Invalidate();
					}
					else
					{
						m_renderingSystem.RenderingContext.Invalidate(task.InvalidatedRegions.ComputeInvalidatedRectangle());
					}

					CurrentInvalidatePairedRegions = task.InvalidatedRegions;

					// Contexts of the parent and its descendants are dropped only after processing
					// and the repaint request, which still used them.
					foreach(GraphicalTreeItem item in nodesToProcess)
					{
						m_contexts.RemoveDirectly(item);
					}
					GaugeLayers.InvalidateLayerContainer(invalidatedNode);
				}
				finally
				{
					// The invalidation graphics is disposed even if processing throws.
					if (g != null)
					{
						g.Dispose();
					}
				}
			}
			else
			{
				// Full path: repaint everything, drop every context, and require a new Update
				// before hit tests or partial invalidation can use the tree again.
				m_renderingSystem.RenderingContext.Invalidate();
				DisposeContexts();
				m_needToUpdateTree = true;
				this.GaugeLayers.InvalidateContents();
				CurrentInvalidatePairedRegions = null;
				
			}
		}

		IInvalidatedPairedRegionCollection CurrentInvalidatePairedRegions
		{
			get
			{
				return m_currentInvalidatedPairedRegions;
			}
			// Setting disposes the previously stored collection first, so the tree holds at most
			// one live collection.
			set
			{
				if (m_currentInvalidatedPairedRegions != null)
				{
					m_currentInvalidatedPairedRegions.Dispose();
				}
				m_currentInvalidatedPairedRegions = value;
			}
		}


		public void Update(IGraphicsEx g)
		{
			// Does nothing unless an invalidation happened since the last pass.
			if( m_needToUpdateTree )
			{
                if (AssemblySettings.Current.ClearCacheAfterUpdating)
                {
                    ResourceLibrary.Current.Clear();
                }

                // With an empty context size the pass is skipped, but the flag is still cleared.
                if (!m_renderingSystem.IsContextSizeEmpty)
                {
                    // The state is saved because InitializeGraphics changes the graphics and the
                    // new context cache captures g.Transform right after.
                    object gState = g.Save();
                    
                    m_renderingSystem.InitializeGraphics(g);
                    
                    m_contexts = new DravoTec.WinForms.Gauge.Tree.Processing.ProcessingContextCache(this, g.Transform);
                    UpdatingTask task = new UpdatingTask(g, UpdatingTask.InvalidatedRegionStategyType.NoStrategy, this);
                    
                    // The pass starts at the synthetic root and fills the fresh context cache.
                    task.CreateProcessor(m_contexts).ProcessTree(m_rootNode);
                    CurrentInvalidatePairedRegions = task.InvalidatedRegions;
                    
                    g.Restore(gState);
                }

				m_needToUpdateTree = false;
			}
		}




		public void Update()
		{
			IGraphicsEx g = m_renderingSystem.RenderingContext.CreateInvalidationGraphics();

			// If no invalidation graphics can be created, no update happens and the flag stays
			// set.
			if (g != null)
			{
				Update(g);
				g.Dispose();
			}
		}

		public void Draw(IGraphicsEx g)
		{
            // A temporary bitmap of the rendering context size goes to the layer drawing and is
            // disposed afterwards.
            using (Bitmap gaugeImage = new Bitmap(m_renderingSystem.ContextSize.Width, m_renderingSystem.ContextSize.Height))
            {
                Draw(g, gaugeImage);
            }
		}

		public void Draw(IGraphicsEx g, Bitmap gaugeImage)
		{
			Draw(g, gaugeImage, GaugeLayerType.All);
		}

		public void Draw(IGraphicsEx g, Bitmap gaugeImage, GaugeLayerType layersToProcess)
		{
			m_renderingSystem.InitializeGraphics(g);

			// Drawing uses the contexts built by the last updating pass.
			DrawingTask task = new DrawingTask(g, new GraphicalLeaf[0]);

			TreeProcessor processor = task.CreateProcessor(m_contexts);
            processor.ProcessTree(this.GaugeLayers, layersToProcess, g, gaugeImage);
			// Local image GDI caches are released after every draw, while the built images stay
			// cached.
			Cache.DisposeGdiCache();
			m_needToUpdateTree = false;

			// When tracing is enabled, a second pass writes the tree as XML to a log file, if one
			// could be set up.
			if (AssemblySettings.Current.XmlTreeTraceEnabled)
			{
				TracingTask tracingTask = new TracingTask(g.Transform);

				tracingTask.CreateProcessor(m_contexts).ProcessTree(m_rootNode);

				FileInfo fileInfo = GaugeUtils.InitializeLogInfo("tree");
				if (fileInfo != null)
				{
					tracingTask.SaveXml(fileInfo.FullName);
				}
			}

			// Records that at least one draw has happened, and CallToDraw exposes this.
			m_callToDraw = true;
		}

		public bool CallToDraw
		{
			get
			{
				return m_callToDraw;
			}
		}

        public FoundTargetBoundCollection FindLeaf(Point point)
		{
			// Before an updating pass there are no contexts to hit-test, so an empty collection is
			// returned.
			if (m_needToUpdateTree)
			{
                return new FoundTargetBoundCollection();
			}

			HitDetectionTask task = new HitDetectionTask(point);

			task.CreateProcessor(m_contexts).ProcessTree(this.m_rootNode);

			return task.TargetBoundsFound;
		}


		public LeafBoundingBoxSet ComputeBoundingBoxes(GraphicalNode rootNode)
		{
			BoudingBoxTask task = new BoudingBoxTask(rootNode);
			
			task.CreateProcessor(m_contexts).ProcessTree(rootNode);

			return task.BoundingBoxes;
		}
		
		/// <summary>
		/// Computes r1 × r2⁻¹ (Prepend puts r1 on the left), so points go through the top node's
		/// transform and then the inverse of the child's. Example: top translated by (10,0) and
		/// child by (30,0) give a translation of (-20,0). The caller owns the returned matrix.
		/// </summary>
		public Matrix ComputeRelativeTransform(GraphicalNode topNode, GraphicalNode childNode)
		{
			Matrix r1 = m_contexts[topNode].Transform;
			Matrix r2 = m_contexts[childNode].Transform;

			Matrix r3 = r2.Clone();
			r3.Invert();

			r3.Multiply(r1, MatrixOrder.Prepend);
			return r3;
		}
	}

	/// <summary>
	/// Passed to BeforeInvalidate handlers. InvalidatedNode is null for a whole-tree invalidation,
	/// and Skip starts false.
	/// </summary>
	internal sealed class GraphicalTreeInvalidateArgs : EventArgs
	{
		bool m_skip;
		readonly GraphicalNode m_node;

		public GraphicalTreeInvalidateArgs(GraphicalNode node)
		{
			m_node = node;
		}

		public bool Skip
		{
			get
			{
				return m_skip;
			}
			set
			{
				m_skip = value;
			}
		}

		public GraphicalNode InvalidatedNode
		{
			get
			{
				return m_node;
			}
		}
	}
}
