/*
 * Binds the shared name-and-constructor conversion to RadialBorderStyle values.
 */
using System.ComponentModel;

namespace DravoTec.WinForms.Gauge{
	internal class RadialBorderStyleTypeConverter: Designer.StyleTypeConverter {
		public RadialBorderStyleTypeConverter() :
			base(typeof(RadialBorderStyle)) {
		}
	}
}
