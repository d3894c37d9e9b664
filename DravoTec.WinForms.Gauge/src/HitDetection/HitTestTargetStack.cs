using System;
using System.Collections;

namespace DravoTec.WinForms.Gauge.HitDetection
{
	/// <summary>
	/// Represents a stack of hit test targets.
	/// </summary>
	public sealed class HitTestTargetStack : CollectionBase, ICloneable
	{
		#region constructors

		internal HitTestTargetStack()
		{
		}

		/// <summary>
		/// Creates an user, and independent (ie: no recompute throughout
		/// the gauge) copy of the stack.
		/// </summary>
		/// <returns>A copy of the stack.</returns>
		public object Clone()
		{
			HitTestTargetStack result = new HitTestTargetStack();
			// Targets are copied bottom to top, so the copy keeps the same order while sharing the
			// same target instances.
			foreach (IHitTestTarget target in List)
				result.Push(target);
			return result;
		}

		#endregion

		#region proprietes

		/// <summary>
		/// Retrieves the top most target that contains a none empty tool tip.
		/// </summary>
		public IHitTestTarget TopMostNoneEmptyTarget
		{
			get
			{
				// The stack is scanned from the top down, so the first match is the topmost target
				// with a non-empty tool tip.
				for (int i = Count - 1; i >= 0; i--)
				{
					IHitTestTarget target = (IHitTestTarget)List[i];
					if (target.ToolTip != String.Empty)
						return target;
				}

				// When every tool tip is empty, the top target is returned; an empty stack gives
				// null.
				if (Count != 0)
					return Peek();

				return null;
			}
		}

		#endregion

		#region methodes

		/// <summary>
		/// Retrieves the top most target without removing it from the stack.
		/// </summary>
		/// <returns>The top most target.</returns>
		public IHitTestTarget Peek()
		{
			if (Count == 0)
				throw new InvalidOperationException("The stack is empty.");

			return (IHitTestTarget)List[Count - 1];
		}

		/// <summary>
		/// Retrieves the top most target and removes it from the stack.
		/// </summary>
		/// <returns>The removed target.</returns>
		public IHitTestTarget Pop()
		{
			IHitTestTarget target = Peek();
			// Push rejects duplicates, so this removes exactly the top entry.
			List.Remove(target);
			return target;
		}

		/// <summary>
		/// Pushes a target to the top of the stack.
		/// </summary>
		public void Push(IHitTestTarget target)
		{
			if (target == null)
				throw new ArgumentNullException("target");

			// A target may appear only once, which keeps Pop and Contains unambiguous.
			if(List.Contains(target))
				throw new ArgumentException("The target already exists", "target");

			List.Add(target);
		}

    public bool Contains(IHitTestTarget target)
    {
      return List.Contains(target);
    }

		#endregion
	}
}
