using System.Globalization;
using System.IO;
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

		// An empty style is the first built-in one, SevenSegments01.
		[Theory]
		[InlineData(FileFormat.Xml)]
		[InlineData(FileFormat.Binary)]
		public void DigitalPanel_WithAnEmptyCharacterStyle_IsExportedAndImported(FileFormat format)
		{
			MemoryStream stream = new MemoryStream();
			using (DigitalPanel panel = new DigitalPanel())
			{
				panel.Appearance.DigitalCharacterStyle = new DigitalCharacterStyle();
				panel.ValuePadding = 7;
				panel.Export(format, stream);
			}
			stream.Position = 0;

			using (DigitalPanel copy = new DigitalPanel())
			{
				copy.Import(format, stream);

				Assert.Equal("sevensegments01", copy.Appearance.DigitalCharacterStyle.Name);
				Assert.Equal(7, copy.ValuePadding);
			}
		}
	}
}
