/*
 * Holds size, radial location and offset exactly as set, with no drawing or geometry behind them;
 * each starts at its default value.
 */
using System.Drawing;


namespace DravoTec.WinForms.Gauge.Tree
{
	internal class NullGraphicalTreeItem : IGraphicalTreeItem
	{
		float m_size;
		RadialPoint m_location;
		PointF m_offset;

		public NullGraphicalTreeItem()
		{
		}

		public float Size
		{
			get
			{
				return m_size;
			}
			set
			{
				m_size = value;
			}
		}

		public RadialPoint RadialLocation
		{
			get
			{
				return m_location;
			}
			set
			{
				m_location = value;
			}
		}

		public PointF Offset
		{
			get
			{
				return m_offset;
			}
			set
			{
				m_offset = value;
			}
		}
	}

}
