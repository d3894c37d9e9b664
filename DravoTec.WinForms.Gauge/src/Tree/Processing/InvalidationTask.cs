/*
 * Collects the tree leaves whose hit-test bounds meet a device-space rectangle, and invalidates
 * each one's layer container. CreateProcessor builds a TreeProcessor with clipping enabled, so the
 * processor gives each leaf's context a clipping region before ProcessLeaf runs. Nodes always let
 * the walk go into their children and never ask for a second pass. After the walk,
 * InvalidatedLeaves returns the hits in the order they were visited.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge.Tree.Processing
{
	internal class InvalidationTask : IProcessingTask
	{
		/// <summary>
		/// Filled during the walk. The loop in ProcessLeaf stops after the first matching path, so
		/// one call adds a leaf at most once.
		/// </summary>
		readonly ArrayList m_invalidatedLeaves;
        readonly RectangleF m_clippingRect;

        public InvalidationTask(RectangleF clippingRect)
		{
            m_clippingRect = clippingRect;
			m_invalidatedLeaves = new ArrayList();
		}

		public GraphicalLeaf[] InvalidatedLeaves
		{
			get
			{
				// ToArray copies the list, so leaves added later do not change an array that was
				// already returned.
				return (GraphicalLeaf[])m_invalidatedLeaves.ToArray(typeof(GraphicalLeaf));
			}
		}

		void IProcessingTask.ProcessLeaf(GraphicalLeaf leaf, IProcessingContext context, TreeProcessor processor)
		{
            // Only leaves whose clipping is used for invalidation only are filtered here, and only
            // when the context has a region. Every other leaf goes straight to the bounds test.
            if (context.ClippingRegion != null &&
                leaf.Clipping != null &&
                leaf.Clipping.Type == TreeItemClippingType.UseClippingAreaToInvalidateTreeOnly)
            {
                // The region is in device space, as the rectangle is.
                using (Region rg = context.ClippingRegion.Clone())
                {
                    // IsVisible is true if any part of the rectangle lies inside the region. A
                    // leaf is skipped only when the rectangle misses the region entirely.
                    if (!rg.IsVisible(m_clippingRect))
                    {
                        // Object is in a clipping node, but is not in visible region
                        return;
                    }
                }
            }

            // Find the actual clipping rect in logical coordinates
            RectangleF actualClippingRect = RectangleF.Empty;
            using (GraphicsPath rectPath = new GraphicsPath())
            {
                rectPath.AddRectangle(m_clippingRect);
                // Invert changes the matrix in place, so the clone keeps the context's own
                // transform unchanged.
                using (Matrix it = context.Transform.Clone())
                {
                    it.Invert();
                    rectPath.Transform(it);
                    // Takes the bounds of the mapped rectangle, which is the axis-aligned box
                    // around it when the transform rotates. For example, a context that scales by
                    // 2 maps the device rectangle (0,0,100,50) to (0,0,50,25).
                    actualClippingRect = rectPath.GetBounds();
                }
            }

			foreach (GraphicsPath path in leaf.HitTestPaths)
			{
				RectangleF rc = path.GetBounds();
                // Only bounding boxes are compared, so a leaf can match even when its actual shape
                // does not touch the rectangle.
                if (actualClippingRect.IntersectsWith(rc))
                {
                    m_invalidatedLeaves.Add(leaf);
                    GaugeLayers.InvalidateLayerContainer(leaf);
                    break;
                }
			}
		}

		bool IProcessingTask.ProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor)
		{
			// Returning true lets the processor walk every node's children.
			return true;
		}

		bool IProcessingTask.PostProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor)
		{
			// Returning false means no node is walked a second time.
			return false;
		}

		public TreeProcessor CreateProcessor(ProcessingContextCache contexts)
		{
			TreeProcessorConfiguration conf = new TreeProcessorConfiguration(contexts, this);

			conf.IgnorePass = true;
			conf.IgnoreClipping = false;

			return new TreeProcessor(conf);
		}
	}
}
