/*
 * Carries the transform, graphics and tree of an updating pass to tree items. It also gives them
 * the tree's image cache, bounding-box computation, relative transforms and text measurement.
 * PostUpdateEventArgs adds a pass count given by its creator and a settable UpdateAgain flag.
 */
using SysaVo.WinForms.Internal;
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal class UpdateEventArgs : EventArgs
	{
		private readonly Matrix m_transform;
		private readonly IGraphicsEx m_g;
		private readonly GraphicalTree m_tree;

		public UpdateEventArgs(Matrix transform, IGraphicsEx g, GraphicalTree tree)
		{
			m_transform = transform;
			m_g = g;
			m_tree = tree;
		}

		public Matrix Transform
		{
			get
			{
				return m_transform;
			}
		}

		internal IGraphicsEx Graphics
		{
			get
			{
				return m_g;
			}
		}

		public LocalImageCache Cache
		{
			get
			{
				return m_tree.Cache;
			}
		}

		/// <summary>
		/// Runs a bounding-box pass over the subtree using the tree's current contexts.
		/// </summary>
		public LeafBoundingBoxSet ComputeBoundingBox(GraphicalNode rootNode)
		{
			return m_tree.ComputeBoundingBoxes(rootNode);
		}

		public Matrix ComputeRelativeTransform(GraphicalNode topNode, GraphicalNode childNode)
		{
			return m_tree.ComputeRelativeTransform(topNode, childNode);
		}

		/// <summary>
		/// Measures with this pass's graphics and the font's GDI font.
		/// </summary>
		public SizeF MesureString(string displayedText, GaugeFont font)
		{
			return m_g.MeasureString(displayedText, font.GdiFont, 0, false);
		}
	}

	internal class PostUpdateEventArgs : UpdateEventArgs
	{
		/// <summary>
		/// Starts false until a handler sets it.
		/// </summary>
		bool m_updateAgain;
        readonly int m_postUpdateCount;

        public PostUpdateEventArgs(Matrix transform, IGraphicsEx g, GraphicalTree tree, int postUpdateCount)
            : base(transform, g, tree)
		{
            m_postUpdateCount = postUpdateCount;
		}

        public int PostUpdateCount
        {
            get
            {
                return m_postUpdateCount;
            }
        }

		public bool UpdateAgain
		{
			get
			{
				return m_updateAgain;
			}
			set
			{
				m_updateAgain = value;
			}
		}
	}
}
