/*
 * Binds the designer's StyleTypeConverter base class to the Palette type.
 */
namespace DravoTec.WinForms.Gauge
{
	internal class PaletteTypeConverter : DravoTec.WinForms.Gauge.Designer.StyleTypeConverter
	{
		public PaletteTypeConverter() : base(typeof(Palette))
		{
		}
	}
}
