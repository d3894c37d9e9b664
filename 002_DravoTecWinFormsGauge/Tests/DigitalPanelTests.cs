using System.Globalization;
using DravoTec.WinForms.Gauge;
using Xunit;

namespace DravoTec.WinForms.Gauge.Tests
{
	public class DigitalPanelTests
	{
		// The padding is the alignment of the composite format: positive pads on the left,
		// negative on the right; a format the value does not take falls back to the plain one.
		[Theory]
		[InlineData("F1", 6, "   3.1")]
		[InlineData("F1", -6, "3.1   ")]
		[InlineData("X", 8, " 3.14159")]
		public void FormatValue_PadsTheFormattedValue(string valueFormat, int padding, string expected)
		{
			using (DigitalPanel panel = new DigitalPanel())
			{
				panel.Culture = CultureInfo.InvariantCulture;
				panel.ValueFormat = valueFormat;

				Assert.Equal(expected, panel.FormatValue(3.14159, padding));
			}
		}

		// Fourteen segments draw upper-case letters but no lower-case ones, so the text is
		// upper-cased first; seven segments have no letter set, so lower-case letters are dropped.
		// Characters the appearance cannot draw ('%', '!') are left out.
		[Theory]
		[InlineData(true, "AB-1:5")]
		[InlineData(false, "B-1:5")]
		public void FormatValue_DropsCharactersTheAppearanceCannotDraw(bool fourteenSegments, string expected)
		{
			using (DigitalPanel panel = new DigitalPanel())
			{
				panel.Appearance.DigitalCharacterStyle = fourteenSegments ? DigitalCharacterStyle.FourteenSegments02 : DigitalCharacterStyle.SevenSegments01;

				Assert.Equal(expected, panel.FormatValue("aB-1:5%!", 0));
			}
		}
	}
}
