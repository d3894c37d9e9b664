/*
 * Binds the shared StyleTypeConverter base to MarkerStyle; all conversion behaviour comes from the
 * base class.
 */
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Customization;

namespace DravoTec.WinForms.Gauge
{
    internal class MarkerStyleTypeConverter : StyleTypeConverter
	{
		public MarkerStyleTypeConverter():base( typeof( MarkerStyle ) )
		{
		}
	}
}
