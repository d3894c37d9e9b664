using SysaVo.WinForms;

namespace DravoTec.WinForms.Gauge
{
    /// <summary>
    /// Represents the symmetric axis of a radial gauge.
    /// </summary>
	public enum SymmetricAxis 
	{
        /// <summary>
        /// Represents the vertical axis of the gauge, at the center, for left/right symmetry.
        /// </summary>
        VerticalAxis,
        /// <summary>
        /// Represents the horizontal axis of the gauge, at the center, for top/bottom symmetry.
        /// </summary>
        HorizontalAxis,
	};

}
