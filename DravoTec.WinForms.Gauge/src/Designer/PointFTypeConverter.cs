/*
 * Converts PointF values as an "x, y" string, using the X and Y properties and a (float, float)
 * constructor.
 */
using System;

namespace DravoTec.WinForms.Gauge.Designer {
	internal class PointFTypeConverter : CustomPointTypeConverter {
		protected override string Value1Name { get { return "X"; } }
		protected override string Value2Name { get { return "Y"; } }
		protected override Type CustomPointType { get { return typeof(System.Drawing.PointF); } }
	}
}
