using System;
using System.Drawing;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// Drawing resources passed by reference to the command painter.
	/// </summary>
	public struct CommandPaint : IDisposable {
		/// <summary>Background brush; null leaves the background as it is.</summary>
		public Brush brushBack;
		/// <summary>Space in pixels between an image and its text.</summary>
		public int imageGap;

		/// <summary>
		/// Disposes the background brush. Only call it when the brush was made for this state, not
		/// for a shared system brush.
		/// </summary>
		public void Dispose() {
			if (brushBack != null) {
				brushBack.Dispose();
				brushBack = null;
			}
		}
	}
}
