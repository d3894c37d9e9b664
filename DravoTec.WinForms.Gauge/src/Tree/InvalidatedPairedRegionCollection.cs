/*
 * Tracks, for each invalidated graphical node, the paths it covered before and after a change. It
 * computes one padded repaint rectangle and can paint old areas red and new ones green. For a
 * node, SaveCurrentRegions moves the current paths into the previous set, then UpdateRegion adds
 * new current paths. The empty variant draws and tracks nothing, returns an empty rectangle and
 * reports that everything must be invalidated.
 */
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using SysaVo.WinForms.Internal;
using System;

namespace DravoTec.WinForms.Gauge.Tree
{
	/// <summary>
	/// Stands in when no per-node tracking is wanted. NeedToInvalidateAll is true, so the rectangle
	/// it returns is not the repaint area.
	/// </summary>
	internal sealed class EmptyInvalidatedPairedRegionCollection : IInvalidatedPairedRegionCollection
	{
		public bool NeedToInvalidateAll
		{
			get
			{
				return true;
			}
		}

		public Rectangle ComputeInvalidatedRectangle()
		{
			return Rectangle.Empty;
		}

		public void DrawInvalidatedRegions(IGraphicsEx g)
		{}

		public void UpdateRegion(GraphicalNode invalidatedNode, GraphicsPath path, Matrix transform)
		{}

		public void SaveCurrentRegions(GraphicalNode invalidatedNode)
		{}

		public void Dispose()
		{}
	}

	/// <summary>
	///     Stores the previous and current regions of the invalidated nodes.
	/// </summary>
	internal class InvalidatedPairedRegionCollection : IInvalidatedPairedRegionCollection
	{
		private ArrayList m_pairedRegions;

		public InvalidatedPairedRegionCollection()
		{
			m_pairedRegions = new ArrayList();
		}

		public void Dispose()
		{
			foreach(InvalidatedPairedRegion ip in m_pairedRegions)
			{
				ip.Dispose();
			}
			m_pairedRegions.Clear();
		}

		public void DrawInvalidatedRegions(IGraphicsEx g)
		{
			object graphState = g.Save();
			// Paths were already transformed when stored, so an identity transform paints them
			// where they were recorded.
			Matrix transform = new Matrix();
			transform.Reset();
			g.Transform = transform;

			// Alpha 100 keeps overlapping previous and current areas visible through each other.
			Brush brushBefore = new SolidBrush(Color.FromArgb(100, Color.Red));
			Brush brushAfter = new SolidBrush(Color.FromArgb(100, Color.Green));
			foreach(InvalidatedPairedRegion ip in m_pairedRegions)
			{
				foreach(GraphicsPath path in ip.PreviousRegions)
				{
					g.PaintPath(brushBefore, null, path);
				}
				foreach(GraphicsPath path in ip.CurrentRegions)
				{
					g.PaintPath(brushAfter, null, path);
				}
			}
			g.Restore(graphState);

			brushBefore.Dispose();
			brushAfter.Dispose();
		}

		/// <summary>
		/// The first call for a node creates its entry. The path is cloned and transformed, so the
		/// caller's path stays unchanged and the collection owns the clone.
		/// </summary>
		public void UpdateRegion(GraphicalNode invalidatedNode, System.Drawing.Drawing2D.GraphicsPath path, System.Drawing.Drawing2D.Matrix transform)
		{
			InvalidatedPairedRegion pr = Find(invalidatedNode);
			if(pr == null)
			{
				pr = AddInvalidatedItem(invalidatedNode);
			}

			GraphicsPath pathClone = path.Clone() as GraphicsPath;
			pathClone.Transform(transform);
			pr.AddToCurrentRegion(pathClone);
		}

		/// <summary>
		/// Linear search by reference equality on the node.
		/// </summary>
		private InvalidatedPairedRegion Find(GraphicalNode invalidatedNode)
		{
			foreach(InvalidatedPairedRegion ip in m_pairedRegions)
			{
				if(ip.InvalidatedNode == invalidatedNode)
				{
					return ip;
				}
			}
			return null;
		}

		private InvalidatedPairedRegion AddInvalidatedItem(GraphicalNode invalidatedNode)
		{
			InvalidatedPairedRegion pr = new InvalidatedPairedRegion(invalidatedNode);
			m_pairedRegions.Add(pr);
			return pr;
		}

		/// <summary>
		/// The first call for a node only registers it, with no paths. Later calls dispose its
		/// previous paths and move the current ones into their place.
		/// </summary>
		public void SaveCurrentRegions(GraphicalNode invalidatedNode)
		{
			InvalidatedPairedRegion pr = Find(invalidatedNode);
			if(pr == null)
			{
				AddInvalidatedItem(invalidatedNode);
			}
			else
			{
				Find(invalidatedNode).SaveCurrentRegions();
			}
		}

		private bool AreInvalidatedRegionBalanced
		{
			get
			{
				foreach(InvalidatedPairedRegion ip in m_pairedRegions)
				{
					if(ip.CurrentRegions.Length != ip.PreviousRegions.Length)
					{
						return false;
					}
				}

				return true;
			}
		}

		public bool NeedToInvalidateAll
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Unions the bounds of every previous and current path, then pads by 10 on each side. For
		/// example, bounds (12.3, 5, 40.2, 20) become X 13-10=3, Y 5-10=-5, width 41+20=61, height
		/// 20+20=40.
		/// </summary>
		public Rectangle ComputeInvalidatedRectangle()
		{
			GraphicsPath path = new GraphicsPath();
			foreach(InvalidatedPairedRegion ip in m_pairedRegions)
			{
				foreach(GraphicsPath p in ip.PreviousRegions)
				{
					path.AddRectangle(p.GetBounds());
				}
				foreach(GraphicsPath p in ip.CurrentRegions)
				{
					path.AddRectangle(p.GetBounds());
				}
			}
			RectangleF rect = path.GetBounds();
			path.Dispose();

			return new Rectangle(
				new Point(
				(int)Math.Ceiling(rect.X) - 10,
				(int)Math.Ceiling(rect.Y) - 10
				),
				new Size(
				(int)Math.Ceiling(rect.Width) + 20,
				(int)Math.Ceiling(rect.Height) + 20
				));
		}

		/// <summary>
		/// Both lists start null and are created on demand. The getters return empty arrays for a
		/// null list.
		/// </summary>
		private class InvalidatedPairedRegion : IDisposable
		{
			private readonly GraphicalNode m_invalidatedNode;
			private ArrayList m_before;
			private ArrayList m_current;

			public InvalidatedPairedRegion(GraphicalNode invalidatedNode)
			{
				m_invalidatedNode = invalidatedNode;
			}

			public void Dispose()
			{
				if(m_before != null)
				{
					foreach(GraphicsPath path in m_before)
					{
						path.Dispose();
					}
				}
				if(m_current != null)
				{
					foreach(GraphicsPath path in m_current)
					{
						path.Dispose();
					}
				}
			}

			public GraphicalNode InvalidatedNode
			{
				get
				{
					return m_invalidatedNode;
				}
			}

			public GraphicsPath[] PreviousRegions
			{
				get
				{
					if(m_before == null)
					{
						return new GraphicsPath[0];
					}
					else
					{
						// A new array is returned, but it holds the stored path objects
						// themselves.
						return (GraphicsPath[])m_before.ToArray(typeof(GraphicsPath));
					}
				}
			}

			public GraphicsPath[] CurrentRegions
			{
				get
				{
					if(m_current == null)
					{
						return new GraphicsPath[0];
					}
					else
					{
						return (GraphicsPath[])m_current.ToArray(typeof(GraphicsPath));
					}
				}
			}

			public void AddToCurrentRegion(GraphicsPath path)
			{
				if(m_current == null)
				{
					m_current = new ArrayList();
				}

				m_current.Add(path);
			}

			/// <summary>
			/// At most two generations stay alive. The old previous paths are disposed, the current
			/// ones become previous, and a fresh empty current list starts.
			/// </summary>
			public void SaveCurrentRegions()
			{
				if(m_before != null)
				{
					foreach(GraphicsPath path in m_before)
					{
						path.Dispose();
					}
				}
				m_before = m_current;
				m_current = new ArrayList();
			}
		}
	}
}
