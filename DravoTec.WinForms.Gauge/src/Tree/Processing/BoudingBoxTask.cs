/*
 * Measures the leaves of the graphical tree while the processor visits them, recording a
 * LeafBoundingBox for each hit-test path of a leaf that has area. Boxes are expressed relative to
 * the root node's transform rather than in device space. The node callbacks only let the walk
 * descend, and the results are read from BoundingBoxes after the walk.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace DravoTec.WinForms.Gauge.Tree.Processing
{
	internal sealed class BoudingBoxTask: IProcessingTask
	{
		private readonly LeafBoundingBoxSet m_boundingBoxes;
		private readonly GraphicalNode m_rootNode; 

		#region Constructors and execute methods
		/// <summary>
		/// Constructor.
		/// </summary>
		public BoudingBoxTask(GraphicalNode rootNode)
		{		
			m_boundingBoxes = new LeafBoundingBoxSet();
			m_rootNode = rootNode;
		}

		#endregion

		#region IProcessingTask Members

		void IProcessingTask.ProcessLeaf(GraphicalLeaf leaf, IProcessingContext context, TreeProcessor processor)
		{
			GraphicalNode outTransformNode = m_rootNode;
			
			// The leaf's cumulative transform followed by the inverse of the root's transform maps
			// paths back from device space into the space before the initial transform.
			using (Matrix cumulatedTransform = context.Transform.Clone())
			{
				using (Matrix m2 = processor.Contexts[outTransformNode].Transform.Clone())
				{
					m2.Invert();
					cumulatedTransform.Multiply(m2, MatrixOrder.Append);

                    foreach (System.Drawing.Drawing2D.GraphicsPath path in leaf.HitTestPaths)
					{
						// The path is cloned because GraphicsPath.Transform changes a path in
						// place; the leaf's own paths stay untouched.
						using (System.Drawing.Drawing2D.GraphicsPath tmpPath = (System.Drawing.Drawing2D.GraphicsPath)path.Clone())
						{
							tmpPath.Transform(cumulatedTransform);
							RectangleF boundingBox = tmpPath.GetBounds();
							// RectangleF.IsEmpty is true for a zero width or height, so flat paths
							// add no box, while a leaf with several paths can add several.
							if (!boundingBox.IsEmpty)
							{
								LeafBoundingBox leafBoundingBox = new LeafBoundingBox(leaf, boundingBox);
								m_boundingBoxes.Add(leafBoundingBox);
							}
						}
					}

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

		#region Implementation

		public LeafBoundingBoxSet BoundingBoxes
		{
			get	{ return m_boundingBoxes; }
		}

		public TreeProcessor CreateProcessor(ProcessingContextCache contexts)
		{
			TreeProcessorConfiguration configuration = new TreeProcessorConfiguration(contexts, this);
			// Unlike the drawing and hit-detection tasks, both flags are set here.
			configuration.IgnorePass = true;
			configuration.IgnoreClipping = true;

			return new TreeProcessor(configuration);
		}
		
		#endregion

	}
}
