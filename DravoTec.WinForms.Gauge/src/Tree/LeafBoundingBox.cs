/*
 * Pairs a graphical leaf with a rectangle measured for one of its hit-test paths, and answers
 * geometric questions about that box against other rectangles: containment, collision,
 * intersection and how far the leaf sticks out. Every query goes through Bounds, which turns into
 * RectangleF.Empty when the leaf is hidden or the stored rectangle has no area, so a hidden leaf
 * acts as an empty box. Some queries first shrink the box by a fraction around its centre. The
 * nested RectangleSet collects the strips of the leaf lying outside a given rectangle and picks
 * the largest.
 */
using System;
using System.Drawing;
using System.Collections;
using DravoTec.WinForms.Gauge.HitDetection;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal sealed class LeafBoundingBox
	{
		/// <summary>
		/// A leaf can own several boxes, one per hit-test path, and they all share this leaf, so
		/// hiding it through one box hides it for all of them.
		/// </summary>
		private readonly GraphicalLeaf m_leaf;
		private readonly RectangleF m_boundingBox;
		/// <summary>
		/// With zero, the one-argument GetIntersection skips shrinking and intersects the plain
		/// Bounds.
		/// </summary>
		private const float c_defaultApproximationInPercent = 0;
		
		public LeafBoundingBox(GraphicalLeaf leaf, RectangleF boundingBox)
		{
			m_leaf = leaf;
			m_boundingBox = boundingBox;
		}

		public void HideLeaf()
		{
			// Changes the leaf itself, so from now on Bounds of every box built for this leaf is
			// empty.
			m_leaf.Visible = false;
		}

		/// <summary>
		/// Returns whether the leaf is supposed to be rendered
		/// In other terms, whether the bounding box has been set to non empty values & the leaf is not supposed to be hidden
		/// </summary>
		public bool IsLeafVisible
		{
			get
			{	
				// The area check also counts a box with zero width or height as invisible, e.g. a
				// path that is only a horizontal line.
				return m_leaf.Visible && m_boundingBox.Width > 0 && m_boundingBox.Height > 0;
			}
		}

		public object UnderlyingElement
		{
			get
			{
				return m_leaf.UnderlyingElement;
			}
		}

		public IHitTestTarget Target
		{
			get
			{
				return m_leaf.Target;
			}
		}

		public override string ToString()
		{
			return string.Format("Bounds: {0} - Target: {1}", Bounds, this.Target);
		}

		public RectangleF Bounds
		{
			get
			{
				// A hidden or flat box reports an empty rectangle at the origin, so callers
				// computing unions or extremes must skip such boxes explicitly.
				if (!IsLeafVisible)
				{
					return RectangleF.Empty;
				}

				return m_boundingBox;
			}
		}

		public float Width
		{
			get
			{
				return Bounds.Width;
			}
		}

		public float Height
		{
			get
			{
				return Bounds.Height;
			}
		}

		/// <summary>
		/// Lets a box be passed wherever a RectangleF is expected; the conversion yields Bounds, so
		/// a hidden leaf converts to an empty rectangle.
		/// </summary>
		public static implicit operator RectangleF(LeafBoundingBox boundingBox)
		{
			return boundingBox.Bounds;
		}

		private static float GetDimension(RectangleF rect, SizeDimensionType dimension)
		{
			// -1 is the result for any dimension other than Width or Height, such as Both.
			float result = -1;
			switch (dimension)
			{
				case SizeDimensionType.Width:
					result = rect.Width;
					break;
				case SizeDimensionType.Height:
					result = rect.Height;
					break;
			}
			return result;
		}

		private float GetDimensionRatio(RectangleF rect, SizeDimensionType dimension)
		{
			float dimensionLeaf = GetDimension(this.Bounds, dimension);
			float dimensionRect = GetDimension(rect, dimension);

			// Relative excess of the leaf over rect in that dimension: leaf width 100 and rect
			// width 80 give (100 - 80) / 100 = 0.2; a negative result means rect is larger.
			return (dimensionLeaf - dimensionRect) / dimensionLeaf;
		}

		public float GetWidthRatio(RectangleF rect)
		{
			return GetDimensionRatio(rect, SizeDimensionType.Width);
		}

		public float GetHeightRatio(RectangleF rect)
		{
			return GetDimensionRatio(rect, SizeDimensionType.Height);
		}

		private RectangleF GetSkinkedRectangle(float shrinkingInPercent)
		{
			// The exact comparison lets the default approximation return Bounds unchanged.
			if (shrinkingInPercent == 0.0f)
			{
				return this.Bounds;
			}

			RectangleF bounds = this.Bounds;
			// The argument is a fraction of each side, and the centre is kept: bounds (0, 0, 100,
			// 50) with 0.1 give shrinkings of 10 and 5 and the result (5, 2.5, 90, 45).
			float hSrinking = bounds.Width * shrinkingInPercent;
			float vShrinking = bounds.Height * shrinkingInPercent;
			RectangleF result = new RectangleF(new PointF(bounds.X + hSrinking / 2, bounds.Y + vShrinking / 2), new SizeF(bounds.Width - hSrinking, bounds.Height - vShrinking));
			return result;
		}

		/// <summary>
		/// True when the shrunken leaf lies fully inside rect, edges included, so a leaf that
		/// overflows rect by less than the approximation still counts as contained.
		/// </summary>
		public bool IsContained(RectangleF rect, float approximationInPercent)
		{
			RectangleF skinkedRect = GetSkinkedRectangle(approximationInPercent);
			if (skinkedRect.X >= rect.X &&
				skinkedRect.Y >= rect.Y &&
				skinkedRect.X + skinkedRect.Width <= rect.X + rect.Width &&
				skinkedRect.Y + skinkedRect.Height <= rect.Y + rect.Height)
			{
				return true;
			}

			return false;
		}

		public bool Collide(RectangleF rect)
		{
			return Bounds.IntersectsWith(rect);
		}

		public bool IsNotContainedBecauseOfWidth(RectangleF rect)
		{
			// True when the leaf pokes out to the left or right of rect: rect starting at X 10 and
			// a leaf starting at X 5 give 10 > 5.
			return rect.X > Bounds.X || rect.X + rect.Width < Bounds.X + Bounds.Width;
		}

		public bool IsNotContainedBecauseOfHeight(RectangleF rect)
		{
			return rect.Y > Bounds.Y || rect.Y + rect.Height < Bounds.Y + Bounds.Height;
		}

		/// <summary>
		/// Unshrunk test through RectangleF.Contains.
		/// </summary>
		public bool IsContained(RectangleF rect)
		{
			return rect.Contains(Bounds);
		}

		public RectangleF GetIntersection(RectangleF rect)
		{
			return GetIntersection(rect, c_defaultApproximationInPercent);
		}

		public RectangleF GetIntersection(RectangleF rect, float approximationInPercent)
		{
			RectangleF skinkedRect = GetSkinkedRectangle(approximationInPercent);
			// RectangleF.Intersect leaves an empty rectangle when the two do not overlap.
			skinkedRect.Intersect(rect);
			return skinkedRect;
		}

		/// <summary>
		/// Holds candidate strips for GetMaxBoundingBoxCausingNoneContainment; the list is created
		/// on the first Add, so Count is zero until then.
		/// </summary>
		private sealed class RectangleSet
		{
			private ArrayList m_set;

			public void Add(RectangleF boundingBox)
			{
				if (m_set == null)
				{
					m_set = new ArrayList();
				}

				m_set.Add(boundingBox);
			}

			public int Count
			{
				get
				{
					if (m_set != null)
					{
						return m_set.Count;
					}

					return 0;
				}
			}

			private static float GetMaxDimension(RectangleF rect, SizeDimensionType dimension)
			{
				float result = -1;
				switch (dimension)
				{
					case SizeDimensionType.Height:
						result = LeafBoundingBox.GetDimension(rect, SizeDimensionType.Height);
						break;
					case SizeDimensionType.Width:
						result = LeafBoundingBox.GetDimension(rect, SizeDimensionType.Width);
						break;
					case SizeDimensionType.Both:
						result = Math.Max(LeafBoundingBox.GetDimension(rect, SizeDimensionType.Width), LeafBoundingBox.GetDimension(rect, SizeDimensionType.Height));
						break;
				}
				return result;
			}

			/// <summary>
			/// The first rectangle is the starting winner and is replaced only by a strictly larger
			/// later one, so ties go to the earliest added; later rectangles without area are
			/// skipped.
			/// </summary>
			public RectangleF GetRectangleWithMaxDimension(SizeDimensionType dimension)
			{
				if (this.Count == 0)
				{
					return RectangleF.Empty;
				}

				RectangleF curRectWithMaxDimension = (RectangleF) m_set[0];

				if (this.Count > 1)
				{
					for (int i = 1; i < m_set.Count; ++i)
					{
						RectangleF rect = (RectangleF)m_set[i];
                        if (rect.Height <= 0 || rect.Width <= 0)
						{
							continue;
						}
						// For Both, the measure is the longer side of each rectangle.
						float maxDimension = GetMaxDimension(rect, dimension);
						float curMaxDimension = GetMaxDimension(curRectWithMaxDimension, dimension);
						if (maxDimension > curMaxDimension)
						{
							curRectWithMaxDimension = rect;
						}
					}
				}

				return curRectWithMaxDimension;
			}
		}

		/// <summary>
		/// Returns the largest part of the leaf lying outside rect along the requested dimensions:
		/// empty when rect holds the leaf, the whole leaf when they do not overlap, otherwise the
		/// biggest of up to four strips. Example: leaf (0, 0, 100, 100), rect (0, 0, 100, 70) and
		/// Height give the bottom strip (0, 70, 100, 30).
		/// </summary>
		public RectangleF GetMaxBoundingBoxCausingNoneContainment(RectangleF rect, SizeDimensionType dimension)
		{
			RectangleF leafRect = this.Bounds;
			if (rect.Contains(leafRect))
			{
				return RectangleF.Empty;
			}
			if (!leafRect.IntersectsWith(rect))
			{
				return leafRect;
			}

			RectangleSet sessionSet = new RectangleSet();
			// Strips are added in the order bottom, right, top, left, which decides the winner on
			// ties.
			if ((dimension & SizeDimensionType.Height) != 0 && (rect.Y + rect.Height) < (leafRect.Y + leafRect.Height))
			{
				RectangleF difference = new RectangleF(new PointF(leafRect.X, rect.Y + rect.Height), new SizeF(leafRect.Width, (leafRect.Y + leafRect.Height) - (rect.Y + rect.Height)));
				sessionSet.Add(difference);
			}
			
			if ((dimension & SizeDimensionType.Width) != 0 && (rect.X + rect.Width) < (leafRect.X + leafRect.Width))
			{
				RectangleF difference = new RectangleF(new PointF(rect.X + rect.Width, leafRect.Y), new SizeF((leafRect.X + leafRect.Width) - (rect.X + rect.Width), leafRect.Height));
				sessionSet.Add(difference);
			}
			
			if ((dimension & SizeDimensionType.Height) != 0 && rect.Y > leafRect.Y)
			{
				RectangleF difference = new RectangleF(new PointF(leafRect.X, leafRect.Y), new SizeF(leafRect.Width, rect.Y - leafRect.Y));
				sessionSet.Add(difference);
			}
			
			if ((dimension & SizeDimensionType.Width) != 0 && rect.X > leafRect.X)
			{
				RectangleF difference = new RectangleF(new PointF(leafRect.X, leafRect.Y), new SizeF(rect.X - leafRect.X, leafRect.Height));
				sessionSet.Add(difference);
			}

			RectangleF boundingBestRect = sessionSet.GetRectangleWithMaxDimension(dimension);
			return boundingBestRect;
		}
	}
}
