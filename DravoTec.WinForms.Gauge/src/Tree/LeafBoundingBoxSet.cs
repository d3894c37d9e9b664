/*
 * Holds LeafBoundingBox entries in insertion order, until Sort reorders them, and derives extent
 * information from the visible ones only: the overall bounding rectangle and the boxes reaching
 * furthest left and right. The left-most and right-most boxes are cached; Add clears the cache,
 * and the getters rebuild it on demand by scanning every entry. ComputeTotalBoundingBox scans all
 * entries again on each call.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Collections;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal sealed class LeafBoundingBoxSet : IEnumerable
	{
		private readonly ArrayList m_set;
		/// <summary>
		/// Cache filled by ComputeLeftAndRightMostBoundingBoxes; null means not computed yet or no
		/// visible box exists.
		/// </summary>
		private LeafBoundingBox m_leftMostBoundingBox;
		private LeafBoundingBox m_rightMostBoundingBox;

		public LeafBoundingBoxSet() 
		{
			m_set = new ArrayList();
		}

		public void Add(LeafBoundingBox boundingBox)
		{
			this.ResetLeftAndRightMostBoundingBoxes();
			m_set.Add(boundingBox);
		}

		public void AddRange(LeafBoundingBoxSet boundingBoxSet)
		{
			foreach (LeafBoundingBox boundingBox in boundingBoxSet)
			{
				this.Add(boundingBox);
			}
		}

		/// <summary>
		/// Sorting leaves the cached extremes as they are.
		/// </summary>
		public void Sort(IComparer comparer)
		{
			m_set.Sort(comparer);
		}

		public int Count
		{
			get
			{
				return m_set.Count;
			}
		}

		public IEnumerator GetEnumerator()
		{
			return m_set.GetEnumerator();
		}

		public LeafBoundingBox this[int index]
		{
			get
			{
				return m_set[index] as LeafBoundingBox;
			}
		}


		private void ResetLeftAndRightMostBoundingBoxes()
		{
			m_leftMostBoundingBox = null;
			m_rightMostBoundingBox = null;
		}

		private void ComputeLeftAndRightMostBoundingBoxes()
		{
			this.ResetLeftAndRightMostBoundingBoxes();
			foreach (LeafBoundingBox boundingBox in m_set)
			{
				if (!boundingBox.IsLeafVisible)
					continue;
				// The first visible box seeds both extremes; because the comparisons are strict,
				// on equal edges the earliest box in the list wins.
				if (m_leftMostBoundingBox == null)
				{
					m_leftMostBoundingBox = boundingBox;
				}
				else
				{
					RectangleF rect = boundingBox.Bounds;
					// Hidden leaves report empty bounds at (0,0), so they are skipped above.
					// The getters recompute only when the cached entry itself is hidden.
					if (rect.Left < m_leftMostBoundingBox.Bounds.Left)
					{
						m_leftMostBoundingBox = boundingBox;
					}
				}
				if (m_rightMostBoundingBox == null)
				{
					m_rightMostBoundingBox = boundingBox;
				}
				else
				{
					RectangleF rect = boundingBox.Bounds;
					if (rect.Right > m_rightMostBoundingBox.Bounds.Right)
					{
						m_rightMostBoundingBox = boundingBox;
					}
				}
			}
		}


		public LeafBoundingBox LeftMostBoundingBox
		{
			get
			{
				// Recomputes when nothing is cached or when the cached box's leaf has been hidden
				// since; the result is still null when no box is visible.
				if (m_leftMostBoundingBox == null || !m_leftMostBoundingBox.IsLeafVisible)
				{
					this.ComputeLeftAndRightMostBoundingBoxes();
				}
				return m_leftMostBoundingBox;
			}
		}

		public LeafBoundingBox RightMostBoundingBox
		{
			get
			{
				if (m_rightMostBoundingBox == null || !m_rightMostBoundingBox.IsLeafVisible)
				{
					this.ComputeLeftAndRightMostBoundingBoxes();
				}
				return m_rightMostBoundingBox;
			}
		}

		public bool AreAnyLeafHidden
		{
			get
			{
				// An empty set gives false; a box with zero width or height counts as hidden.
				bool result = false;
				foreach (LeafBoundingBox boundingBox in m_set)
				{
					if (!boundingBox.IsLeafVisible)
					{
						result = true;
						break;
					}

				}

				return result;
			}
		}

		/// <summary>
		/// Union of the visible boxes: (0, 0, 10, 10) and (20, 5, 10, 10) give (0, 0, 30, 15). An
		/// empty set or a set of hidden boxes gives RectangleF.Empty.
		/// </summary>
		public RectangleF ComputeTotalBoundingBox()
		{
            if (Count == 0)
				return RectangleF.Empty;

			float left = 0F;
			float top = 0F;
			float right = 0F;
			float bottom = 0F;
			// The first visible box seeds the edges; starting the union from the zero values would
			// stretch it to the origin.
			bool init = false;

		    foreach(LeafBoundingBox boundingBox in m_set)
			{
				if (!boundingBox.IsLeafVisible)
					continue;

			    RectangleF currBound = boundingBox.Bounds;
					
				if (!init)
				{
					init = true;
					left = currBound.X;
					top = currBound.Y;
					right = currBound.X + currBound.Width;
					bottom = currBound.Y + currBound.Height;
				}
				else
				{
					left = Math.Min(left, currBound.X);
					top = Math.Min(top, currBound.Y);
					right = Math.Max(right, currBound.X + currBound.Width);
					bottom = Math.Max(bottom, currBound.Y + currBound.Height);				
				}
			}

		    if (!init)
				return RectangleF.Empty;

            return new RectangleF(new PointF(left, top), new SizeF(right - left, bottom - top));
		}
	}
}
