/*
 * Reuses the X and Y handling of PointFTypeConverter, but falls back to GfxPointF without a
 * context.
 */
using System;

namespace DravoTec.WinForms.Gauge.Designer {
	internal class GfxPointFTypeConverter : PointFTypeConverter {
		protected override Type CustomPointType { get { return typeof(Internal.GfxPointF); } }
	}
}
