/*
 * Hands NeedleStyle to the shared StyleTypeConverter base for its designer conversion.
 */
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Customization;

namespace DravoTec.WinForms.Gauge
{
    internal class NeedleStyleTypeConverter : StyleTypeConverter
	{
		public NeedleStyleTypeConverter():base( typeof( NeedleStyle ) )
		{
		}
	}
}
