/*
 * Reuses the Width and Height handling of SizeFTypeConverter, but falls back to GfxSizeF without a
 * context.
 */
using System;

namespace DravoTec.WinForms.Gauge.Designer {
	internal class GfxSizeFTypeConverter : SizeFTypeConverter {
		protected override Type CustomPointType { get { return typeof(Internal.GfxSizeF); } }
	}
}
