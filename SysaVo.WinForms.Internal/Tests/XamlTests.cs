/*
 * Builds DataTemplate objects from XAML strings and checks what they paint on a bitmap and where
 * they arrange their children. Paint clears a bitmap to white and paints the template over all of
 * it, so the tests can read pixel colours; Arranged reads a named child's BoundsArrange, which the
 * tests read only after a Paint call. Other tests check grid, dock panel and canvas layout with a
 * bound value passed through a converter, descending gradient stops, number parsing under a
 * foreign thread culture, and the FormatException raised for an unknown attribute or converter
 * key.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Threading;
using SysaVo.WinForms.Internal;
using SysaVo.WinForms.Internal.Vector;
using Xunit;

namespace SysaVo.WinForms.Internal.Tests
{
	public class XamlTests
	{
		private const string Header = "<DataTemplate xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml'>";

		private static Bitmap Paint(DataTemplate template, int width, int height)
		{
			// Cleared to white first so that any pixel the template does not cover reads as White.
			Bitmap bitmap = new Bitmap(width, height);
			using (Graphics g = Graphics.FromImage(bitmap))
				g.Clear(Color.White);
			using (GraphicsEx gx = GraphicsEx.FromImage(bitmap, false))
				template.Paint(gx, new RectangleF(0, 0, width, height), 1f, DataTemplatePaintFlags.None);
			return bitmap;
		}

		private static RectangleF Arranged(DataTemplate template, string name)
		{
			return ((IXamlObject) template.FindChild(name)).BoundsArrange;
		}

		[Fact]
		public void FilledRectangleOnCanvas_PaintsOnlyItsArea()
		{
			DataTemplate template = new DataTemplate(Header +
				"<Canvas><Rectangle Canvas.Left='10' Canvas.Top='20' Width='30' Height='40' Fill='#FF0000'/></Canvas>" +
				"</DataTemplate>", null);

			using (Bitmap bitmap = Paint(template, 100, 100))
			{
				// The rectangle covers x 10 to 40 and y 20 to 60; (25, 40) and (11, 21) lie inside
				// it, while (5, 5) lies above and left of it, (45, 40) right of it and (25, 65)
				// below it.
				Assert.Equal(Color.Red.ToArgb(), bitmap.GetPixel(25, 40).ToArgb());
				Assert.Equal(Color.Red.ToArgb(), bitmap.GetPixel(11, 21).ToArgb());
				Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(5, 5).ToArgb());
				Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(45, 40).ToArgb());
				Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(25, 65).ToArgb());
			}
		}

		[Fact]
		public void PathData_IsFilledInsideOnly()
		{
			DataTemplate template = new DataTemplate(Header +
				"<Canvas><Path Data='M10,10 L90,10 L10,90 Z' Fill='Blue'/></Canvas>" +
				"</DataTemplate>", null);

			using (Bitmap bitmap = Paint(template, 100, 100))
			{
				// The triangle's corners are (10,10), (90,10) and (10,90); (20,20) lies inside,
				// while (80,80) lies past the edge where x + y = 100.
				Assert.Equal(Color.Blue.ToArgb(), bitmap.GetPixel(20, 20).ToArgb());
				Assert.Equal(Color.White.ToArgb(), bitmap.GetPixel(80, 80).ToArgb());
			}
		}

		[Fact]
		public void GridDockPanelAndCanvas_ArrangeChildren_WithBoundWidth()
		{
			DataTemplate template = new DataTemplate(Header +
				"<DataTemplate.Resources><MultiplyConverter x:Key='mul'/></DataTemplate.Resources>" +
				"<Grid>" +
				"<Grid.RowDefinitions><RowDefinition Height='20'/><RowDefinition Height='*'/><RowDefinition Height='2*'/></Grid.RowDefinitions>" +
				"<Grid.ColumnDefinitions><ColumnDefinition Width='*'/><ColumnDefinition Width='*'/></Grid.ColumnDefinitions>" +
				"<Rectangle x:Name='cell' Grid.Row='1' Grid.Column='1' Margin='2'/>" +
				"<DockPanel x:Name='dock' Grid.Row='2' Grid.ColumnSpan='2'>" +
				"<Rectangle x:Name='left' DockPanel.Dock='Left' Width='{Binding Path=W, Converter={StaticResource mul}, ConverterParameter=2}'/>" +
				"<Rectangle x:Name='top' DockPanel.Dock='Top' Height='10'/>" +
				"<Canvas x:Name='canvas' DockPanel.Dock='Fill'><Ellipse x:Name='dot' Canvas.Left='5' Canvas.Top='25%' Width='10' Height='10'/></Canvas>" +
				"</DockPanel>" +
				"</Grid>" +
				"</DataTemplate>", null);

			// The bound value is set before painting, so the layout below already uses it.
			template.Bindings["W"].Value = 15f;
			Paint(template, 200, 320).Dispose();

			// Rows: 20 px, then 300 px shared 1:2; columns split 200 evenly.
			Assert.Equal(new RectangleF(102, 22, 96, 96), Arranged(template, "cell"));
			// Row 2 starts at 20 + 100 = 120, is 200 px high and spans both 100 px columns.
			Assert.Equal(new RectangleF(0, 120, 200, 200), Arranged(template, "dock"));
			// The bound width 15 goes through the converter with parameter 2.
			Assert.Equal(new RectangleF(0, 120, 30, 200), Arranged(template, "left"));
			// The left strip takes 30 px, so the top strip starts at x 30 and takes the rest of
			// the width, 200 - 30 = 170.
			Assert.Equal(new RectangleF(30, 120, 170, 10), Arranged(template, "top"));
			// The fill part gets what is left: from y 130 down to the bottom at 320, a height of
			// 190.
			Assert.Equal(new RectangleF(30, 130, 170, 190), Arranged(template, "canvas"));
			// 25% of the canvas height 190 is 47.5.
			Assert.Equal(new RectangleF(35, 177.5f, 10, 10), Arranged(template, "dot"));
		}

		[Fact]
		public void GradientStopsListedFromOneDownToZero_PaintLikeAscendingStops()
		{
			// The stops are listed from offset 1 down to 0, yet the test expects blue at the left,
			// green in the middle and red at the right, as with ascending stops.
			DataTemplate template = new DataTemplate(Header +
				"<Canvas><Rectangle Width='100' Height='10'><Rectangle.Fill><LinearGradientBrush StartPoint='0,0' EndPoint='1,0'>" +
				"<GradientStop Offset='1' Color='#FF0000'/><GradientStop Offset='0.5' Color='#00FF00'/><GradientStop Offset='0' Color='#0000FF'/>" +
				"</LinearGradientBrush></Rectangle.Fill></Rectangle></Canvas></DataTemplate>", null);

			using (Bitmap bitmap = Paint(template, 100, 10))
			{
				Assert.True(bitmap.GetPixel(1, 5).B > 200);
				Assert.True(bitmap.GetPixel(50, 5).G > 200);
				Assert.True(bitmap.GetPixel(98, 5).R > 200);
			}
		}

		[Fact]
		public void DoubleElement_IsReadWithTheInvariantCulture()
		{
			CultureInfo culture = Thread.CurrentThread.CurrentCulture;
			// de-DE reads "20.5" with a comma as the decimal separator, so parsing with the thread
			// culture would not give 20.5.
			Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
			try
			{
				DataTemplate template = new DataTemplate(Header +
					"<Canvas><Rectangle x:Name='r' Height='10'><Rectangle.Width><Double>20.5</Double></Rectangle.Width></Rectangle></Canvas>" +
					"</DataTemplate>", null);
				Paint(template, 100, 100).Dispose();

				Assert.Equal(20.5f, Arranged(template, "r").Width);
			}
			finally
			{
				Thread.CurrentThread.CurrentCulture = culture;
			}
		}

		[Fact]
		public void UnknownAttribute_ThrowsFormatException()
		{
			// Rectangle has no attribute Colour, and the message names it.
			FormatException error = Assert.Throws<FormatException>(() => new DataTemplate(Header +
				"<Canvas><Rectangle Colour='Red'/></Canvas></DataTemplate>", null));
			Assert.Contains("Colour", error.Message);
		}

		[Fact]
		public void BindingConverterNotInResources_ThrowsFormatException()
		{
			// The only resource key is "mul", so the converter key "other" cannot be found, and
			// the message names it.
			FormatException error = Assert.Throws<FormatException>(() => new DataTemplate(Header +
				"<DataTemplate.Resources><MultiplyConverter x:Key='mul'/></DataTemplate.Resources>" +
				"<Canvas><Rectangle Width='{Binding Path=W, Converter={StaticResource other}}'/></Canvas></DataTemplate>", null));
			Assert.Contains("other", error.Message);
		}
	}
}
