/*
 * Finds what lies under a device-space point. As the tree processor visits leaves, a leaf whose
 * clipping region and any one hit-test path contain the point is recorded with the processor's
 * current z-order, followed by each of its sub hit-test paths that also contain it, each recorded
 * after the z-order is advanced. FoundTargetBoundCollection keeps the entries in discovery order
 * and turns them into a HitTestTargetStack with an optional background target at the bottom and
 * each distinct target once.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Collections;

namespace DravoTec.WinForms.Gauge.Tree.Processing
{
	/// <summary>
	/// Equality and the hash code use only ZOrder, so two entries with the same z-order count as
	/// equal whatever their targets.
	/// </summary>
	internal class FoundTargetBound
	{
		private int m_zOrder;
		private HitDetection.IHitTestTargetBoundable m_targetBound;

		public FoundTargetBound(HitDetection.IHitTestTargetBoundable targetBound, int zOrder)
		{
			m_targetBound = targetBound;
			m_zOrder = zOrder;
		}
		
		public int ZOrder
		{
			get { return m_zOrder; }
		}

		public HitDetection.IHitTestTargetBoundable TargetBound
		{
			get { return m_targetBound; }
		}

		public override bool Equals(object obj)
		{
			if (!(obj is FoundTargetBound))
			{
				return false;
			}

			FoundTargetBound ftb = (FoundTargetBound)obj;
			return (ftb.ZOrder == this.ZOrder);
		}

		public override int GetHashCode()
		{
			return this.ZOrder.GetHashCode();
		}

	}

	

	internal class FoundTargetBoundCollection : CollectionBase
	{
		public int Add(FoundTargetBound foundTarget)
		{
			return List.Add(foundTarget);
		}

		public int Add(HitDetection.IHitTestTargetBoundable targetBind, int zorder)
		{
			return Add(new FoundTargetBound(targetBind, zorder));
		}

		public FoundTargetBound this[int index]
		{
			get	{ return (FoundTargetBound) List[index]; }
		}

		/// <summary>
		/// The most recently added entry, i.e. the last one found; null when nothing was hit.
		/// </summary>
		public FoundTargetBound TopTargetBound
		{
			get
			{
				if (this.Count == 0)
				{
					return null;
				}
				return this[Count - 1];
			}
		}

		/// <summary>
		/// Pushes in list order, so the background sits at the bottom and later finds sit higher; a
		/// target already in the stack is not pushed again. Example: background G and finds A, B, A
		/// give G, A, B.
		/// </summary>
		public HitDetection.HitTestTargetStack CreateStack(HitDetection.IHitTestTarget backgroundTarget)
		{
			HitDetection.HitTestTargetStack result = new HitDetection.HitTestTargetStack();

			if (backgroundTarget != null)
			{
				result.Push(backgroundTarget);
			}

			foreach (FoundTargetBound targetBind in List)
			{
				if (result.Contains(targetBind.TargetBound.Target))
				{
					continue;
				}
				result.Push(targetBind.TargetBound.Target);
			}

			return result;
		}
	}

	internal class HitDetectionTask: IProcessingTask
	{
		private FoundTargetBoundCollection m_foundTargetBounds;		
		private Point m_point;

		#region Constructors and execute methods
		/// <summary>
		/// Constructor.
		/// </summary>
		public HitDetectionTask(Point point)
		{	
			m_foundTargetBounds = new FoundTargetBoundCollection();
			m_point = point;
		}

		public FoundTargetBoundCollection TargetBoundsFound
		{
			get	{ return m_foundTargetBounds; }
		}

		#endregion

		#region IProcessingTask Members

		private bool IsPointVisible(Region region, IProcessingContext context)
		{
			// The region is in device space, as the point is.
			Region tmpRegion = region.Clone();

			// A copy is tested, so the context's region is left untouched.
			bool result = tmpRegion.IsVisible(m_point);
			tmpRegion.Dispose();

			return result;
		}

		private bool IsPointVisible(System.Drawing.Drawing2D.GraphicsPath path, IProcessingContext context)
		{
			bool result = true;
			
			using (System.Drawing.Drawing2D.GraphicsPath tmpPath = (System.Drawing.Drawing2D.GraphicsPath)path.Clone())
			{
				// The path is cloned so the leaf's path is not changed; the transform maps the
				// copy into device space to match m_point.
				tmpPath.Transform(context.Transform);
				result = tmpPath.IsVisible(m_point);
			}

			return result;
		}

		void IProcessingTask.ProcessLeaf(GraphicalLeaf leaf, IProcessingContext context, TreeProcessor processor)
		{
			if (context.ClippingRegion != null)
			{
				// A point outside the clip is never a hit, even when a path of the leaf contains
				// it.
				if (!IsPointVisible(context.ClippingRegion, context))
				{
					return;
				}
			}

			bool touchesPath = false;
			foreach(System.Drawing.Drawing2D.GraphicsPath path in leaf.HitTestPaths)
			{
				if (IsPointVisible(path, context))
				{
					touchesPath = true;
					// A leaf is recorded at most once, however many of its paths contain the
					// point.
					m_foundTargetBounds.Add(leaf, processor.ZOrder);
					break;
				}
            }

		    // Sub hit-tests are checked only when the leaf itself was hit.
		    if (!touchesPath)
		        return;

		    foreach (SubHitTest subHitTest in leaf.SubHitTestPaths)
		    {
		        if (IsPointVisible(subHitTest.Path, context))
		        {
		            // The z-order is advanced before each sub hit-test is recorded, so these
		            // entries do not reuse the value the leaf was recorded with.
		            processor.IncrementZOrder();
		            m_foundTargetBounds.Add(subHitTest, processor.ZOrder);
		        }
		    }
        }

		bool IProcessingTask.ProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor)
		{
			return true; //Always descend
		}

		bool IProcessingTask.PostProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor)
		{
			return false;
		}

		#endregion

		public TreeProcessor CreateProcessor(ProcessingContextCache contexts)
		{
			TreeProcessorConfiguration configuration = new TreeProcessorConfiguration(contexts, this);
			configuration.IgnoreClipping = configuration.IgnorePass = false;

			return new TreeProcessor(configuration);
		}
	}
}
