/*
 * Gives FillerStyle its designer conversion by passing the type to the shared StyleTypeConverter
 * base.
 */
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Customization;

namespace DravoTec.WinForms.Gauge
{
    internal class FillerStyleTypeConverter : StyleTypeConverter
	{
		public FillerStyleTypeConverter():base( typeof( FillerStyle ) )
		{
		}
	}
}
