namespace DravoTec.WinForms.CategBar.Internal
{
	using SysaVo.WinForms.Internal;

	/// <summary>
	/// Receives ambient color notifications.
	/// </summary>
	public interface IAmbientNotification
	{
		/// <summary>
		/// Updates the colors from the ambient display.
		/// </summary>
		void UpdateColors(IAmbientDisplay ambient);
	}
}
