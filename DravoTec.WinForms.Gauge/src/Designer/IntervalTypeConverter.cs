/*
 * Converts Interval values as a "min, max" string of doubles, using the MinValue and MaxValue
 * properties and a (double, double) constructor.
 */
using System;

namespace DravoTec.WinForms.Gauge.Designer {
	internal class IntervalTypeConverter : CustomPointTypeConverter {
		protected override string Value1Name { get { return "MinValue"; } }
		protected override string Value2Name { get { return "MaxValue"; } }
		protected override Type CustomPointType { get { return typeof(Interval); } }
		protected override Type ValueType { get { return typeof(double); } }
	}
}
