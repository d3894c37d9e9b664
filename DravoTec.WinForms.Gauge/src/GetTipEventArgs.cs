using System;
using System.Diagnostics.CodeAnalysis;

using DravoTec.WinForms.Gauge.HitDetection;

namespace DravoTec.WinForms.Gauge
{
  /// <summary>
  /// The <b>GetTipEventArgs</b> type
  /// provides data for the tooltip event handler: the graphical objects of gauge that are 
  /// underneath the pointer.
  /// </summary>
  public sealed class GetTipEventArgs : EventArgs
  {
		/// <summary>
		/// Requires at least one target, so handlers always see some part under the pointer.
		/// </summary>
		internal GetTipEventArgs(HitTestTargetStack stack)
    {
			if( stack == null )
				throw new ArgumentNullException("stack");

			if( stack.Count == 0 )
				throw new ArgumentException("The stack is empty");

			// A copy is taken so that later changes to the caller's stack do not alter this
			// event's data.
			m_stack = (HitTestTargetStack)stack.Clone();
		}

		/// <summary>
		/// The topmost non-empty gauge part the pointer has been hovering on.
		/// </summary>
		public IHitTestTarget SelectedTarget
		{
			get { return FoundTargets.TopMostNoneEmptyTarget; }
		}

		/// <summary>
		/// The target stack: it provides a list of gauge parts that are under mouse cursor. This list is ordered by mouse location importance. 
		/// </summary>
		public HitTestTargetStack FoundTargets
		{
			get
			{
				// A fresh copy on every read, so a handler that edits the result cannot change
				// what other handlers see.
				return (HitTestTargetStack)m_stack.Clone();
			}
		}

    #region private data

		private readonly HitTestTargetStack m_stack;

    #endregion
  }
}
