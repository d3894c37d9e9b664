using System.Windows.Forms;

namespace SysaVo.WinForms.Internal
{
	/// <exclude />
	public abstract class GraphicsRegion
	{
		/// <summary>
		/// Protected so that only derived regions can construct instances.
		/// </summary>
		protected GraphicsRegion() {}

		/// <summary>
		/// The GDI+ region of a native region; null for any other region.
		/// </summary>
		public static implicit operator System.Drawing.Region(GraphicsRegion region)
		{
			GraphicsEx.GraphicsNativeRegion native = region as GraphicsEx.GraphicsNativeRegion;
			return native != null ? native.Region : null;
		}

		/// <summary>
		/// Wraps a GDI+ region as a native region (null stays null); disposing the wrapper
		/// disposes the region.
		/// </summary>
		public static implicit operator GraphicsRegion(System.Drawing.Region region)
		{
			return region != null ? new GraphicsEx.GraphicsNativeRegion(region) : null;
		}

		#region Dispose

		/// <summary>
		/// Does nothing here; derived regions override to release resources.
		/// </summary>
		public virtual void Dispose()
		{
		}
		#endregion
	}
}
