/*
 * Pairs a clipping type with the path that defines the clip area; the instance owns that path and
 * disposes it.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;


namespace DravoTec.WinForms.Gauge.Tree
{
	internal class TreeItemClipping : IDisposable
	{
		readonly TreeItemClippingType m_type;
		readonly GraphicsPath m_clippingPath;


		public TreeItemClipping(TreeItemClippingType type, RectangleF clippingRect)
		{
			m_type = type;
			m_clippingPath = new GraphicsPath();
			m_clippingPath.AddRectangle(clippingRect);
		}

        /// <summary>
        /// The path is stored, not copied, so it now belongs to this clipping and is disposed with
        /// it; callers must not dispose or reuse it.
        /// </summary>
        public TreeItemClipping(TreeItemClippingType type, GraphicsPath clippingPath)
		{
            m_clippingPath = clippingPath;
            m_type = type;
        }



		public void Dispose()
		{
			m_clippingPath.Dispose();
		}

		public GraphicsPath Path
		{
			get
			{
				return m_clippingPath;
			}
		}

		public TreeItemClippingType Type
		{
			get
			{
				return m_type;
			}
		}
	}

}
