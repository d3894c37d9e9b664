/*
 * Provides a designer type converter for DigitalCharacterStyle by handing that type to the shared
 * StyleTypeConverter base.
 */
namespace DravoTec.WinForms.Gauge
{
	using DravoTec.WinForms.Gauge.Designer;

	internal class DigitalCharacterStyleTypeConverter : StyleTypeConverter
	{
		public DigitalCharacterStyleTypeConverter() : base(typeof(DravoTec.WinForms.Gauge.DigitalCharacterStyle))
		{
		}
	}

}
