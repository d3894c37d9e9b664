/*
 * Applies the shared name-based conversion to RadialCapStyle values.
 */
using System.ComponentModel;

namespace DravoTec.WinForms.Gauge {
	internal class RadialCapStyleTypeConverter: Designer.StyleTypeConverter {
		public RadialCapStyleTypeConverter() :
			base(typeof(RadialCapStyle)) {
		}
	}
}
