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
