/*
 * Positions an annotation's root node on each tree update. A subclass-supplied aligner computes
 * the offset, and AppliedAngle sets the rotation.
 */
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge.Primitives
{
	partial class Annotation
	{
		internal abstract Aligner CreateAligner(UpdateEventArgs e);

		/// <summary>
		/// Subclasses override this to move their drawing to another processing pass.
		/// </summary>
		internal virtual ProcessingPass GetBehindIndicatorProcessingPass()
		{
			return ProcessingPass.Default;
		}

		internal virtual void rootNode_Update(object sender, UpdateEventArgs e)
		{
			// A new aligner is created from each update's event data.
			Aligner aligner=CreateAligner(e);
			RootNode.Offset=aligner.ComputeLocation();
			RootNode.RadialLocation=new RadialPoint(0, AppliedAngle);
			RootNode.IgnoreClipping=false;
		}
	}
}
