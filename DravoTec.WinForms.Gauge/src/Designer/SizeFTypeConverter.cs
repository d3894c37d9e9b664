/*
 * Converts SizeF values as a "width, height" string, using the Width and Height properties and a
 * (float, float) constructor.
 */
using System;

namespace DravoTec.WinForms.Gauge.Designer {
	internal class SizeFTypeConverter : CustomPointTypeConverter {
		protected override string Value1Name { get { return "Width"; } }
		protected override string Value2Name { get { return "Height"; } }
		protected override Type CustomPointType { get { return typeof(System.Drawing.SizeF); } }
	}
}
