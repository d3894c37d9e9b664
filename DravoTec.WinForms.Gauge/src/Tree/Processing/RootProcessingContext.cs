/*
 * Fixed context for the root node: its transform is the initial transform it was given, it reports
 * no clipping region yet counts clipping as defined, and it refuses to recompute its transform or
 * accept a clipping region, both by throwing InvalidOperationException.
 */
using System.Drawing.Drawing2D;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree.Processing
{
	internal class RootProcessingContext: IProcessingContext, System.IDisposable
	{
		private readonly System.Drawing.Drawing2D.Matrix m_initialTransform;
		private readonly GraphicalNode m_node;

		public RootProcessingContext(GraphicalTree tree, System.Drawing.Drawing2D.Matrix initialTransform)
		{
			// Keeps its own copy, so disposing this context does not dispose the caller's matrix.
			m_initialTransform = initialTransform.Clone();
			m_node = tree.RootNode;
		}

		public void Dispose()
		{
			m_initialTransform.Dispose();
		}

		#region IProcessingContext Members

		public GraphicalTreeItem Item
		{
			get { return m_node; }
		}

		public System.Drawing.Drawing2D.Matrix Transform
		{
			get { return m_initialTransform; }
		}

		public bool IsTransformDefined
		{
			get { return true; } // always have the transform
		}

		public void ReadjustCurrentTransform()
		{
			throw new System.InvalidOperationException();
		}

		public System.Drawing.Region ClippingRegion
		{
			get { return null; }
		}

		public bool IsClippingRegionDefined
		{
			get { return true; }
		}

		public void DefineClippingRegion(System.Drawing.Region region)
		{
			throw new System.InvalidOperationException();
		}

		#endregion
	}
}
