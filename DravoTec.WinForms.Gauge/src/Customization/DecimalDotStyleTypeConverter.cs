/*
 * Binds the shared style type converter to DecimalDotStyle by passing that type to its base
 * constructor.
 */
using DravoTec.WinForms.Gauge.Designer;
using ComponentModel=System.ComponentModel;

namespace DravoTec.WinForms.Gauge.Customization
{
	internal class DecimalDotStyleTypeConverter : StyleTypeConverter 
	{
		public DecimalDotStyleTypeConverter():base(typeof(DecimalDotStyle)){}
	}
}
