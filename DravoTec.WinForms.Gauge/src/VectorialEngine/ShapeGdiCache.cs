/*
 * Gives GdiCache two concrete forms, one built with the shape type and one with the mask type.
 */
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge.VectorialEngine
{
	sealed class ShapeGdiCache : GdiCache
	{
		public ShapeGdiCache()
			: base(typeof(VectorialShape))
		{

		}
	}

	sealed class MaskGdiCache : GdiCache
	{
		public MaskGdiCache()
			: base(typeof(Mask))
		{

		}
	}
}
