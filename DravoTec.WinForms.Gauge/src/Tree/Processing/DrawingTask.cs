using System.Collections;
using System.Drawing;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree.Processing
{
	/// <summary>
	/// Draws the leaves with their context transform and clipping. An empty leaf list means every
	/// leaf is drawn.
	/// </summary>
	internal sealed class DrawingTask : IProcessingTask
	{
		private IGraphicsEx m_g;
		private Hashtable m_leavesToDraw;

		public DrawingTask(IGraphicsEx g, GraphicalLeaf[] leavesToDraw)
		{
			m_g = g;
			// Only a non-empty array creates the filter. The set stays null for an empty array,
			// and null means draw all.
			if (leavesToDraw.Length != 0)
			{
				m_leavesToDraw = new Hashtable();
				foreach (GraphicalLeaf leaf in leavesToDraw)
				{
					m_leavesToDraw[leaf] = leaf;
				}
			}
		}

		#region IProcessingTask Members

		void IProcessingTask.ProcessLeaf(GraphicalLeaf leaf, IProcessingContext context, TreeProcessor processor)
		{
			if (m_leavesToDraw != null && !m_leavesToDraw.Contains(leaf))
			{
				return;
			}

			if (context.ClippingRegion != null)
			{
				// The clipping is reduced to the bounding rectangle of the region, so drawing is
				// clipped to that box and not to the exact shape. The region is in device space,
				// so the clip is set before the leaf's transform.
				m_g.ResetTransform();
				m_g.Clip = m_g.CreateRegion(context.ClippingRegion.GetBounds(m_g.Graphics));
			}

			m_g.Transform = context.Transform;
			leaf.Draw(m_g);
			// The clip is reset after each leaf so that it does not carry over to the next leaf,
			// which may have no clipping.
			m_g.Clip = null;
		}

		bool IProcessingTask.ProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor)
		{
			return true;
		}

		bool IProcessingTask.PostProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor)
		{
			return false;
		}

		#endregion

		public TreeProcessor CreateProcessor(ProcessingContextCache contexts)
		{
			TreeProcessorConfiguration configuration = new TreeProcessorConfiguration(contexts, this);
			configuration.IgnorePass = configuration.IgnoreClipping = false;

			return new TreeProcessor(configuration);
		}
	}
}
