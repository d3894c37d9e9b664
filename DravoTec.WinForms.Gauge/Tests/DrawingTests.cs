using System;
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using DravoTec.WinForms.Gauge;
using DravoTec.WinForms.Gauge.Customization;
using SysaVo.WinForms.Internal;
using Xunit;

namespace DravoTec.WinForms.Gauge.Tests
{
	/// <summary>
	/// Drawing behind the licence check: without a licence the control paints its licence message,
	/// so these tests run the part of BaseGauge.Draw that follows the check (PreDrawnInitialize,
	/// then the graphical tree's Update and Draw) into a bitmap. Those members are internal.
	/// </summary>
	public class DrawingTests
	{
		private const BindingFlags Members = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

		private static object Invoke(object target, Type type, string name, params object[] args)
		{
			try
			{
				return type.GetMethod(name, Members, null, Array.ConvertAll(args, a => a.GetType()), null).Invoke(target, args);
			}
			catch (TargetInvocationException e)
			{
				throw e.InnerException;
			}
		}

		private static Bitmap DrawTree(BaseGauge gauge)
		{
			Bitmap bitmap = new Bitmap(gauge.Width, gauge.Height);
			using (Graphics graphics = Graphics.FromImage(bitmap))
			{
				graphics.Clear(Color.White);
				IGraphicsEx g = new GraphicsEx(graphics, false);
				Invoke(gauge, typeof(BaseGauge), "PreDrawnInitialize");
				object tree = typeof(BaseGauge).GetProperty("Tree", Members).GetValue(gauge, null);
				Invoke(tree, tree.GetType(), "Update", g);
				Invoke(tree, tree.GetType(), "Draw", g);
			}
			return bitmap;
		}

		// The characters of the Default palette are near black; borders, ghost segments and the
		// face are lighter.
		private static bool IsLit(Color color)
		{
			return color.GetBrightness() < 0.25f;
		}

		private static Rectangle LitBounds(Bitmap bitmap)
		{
			int left = bitmap.Width, top = bitmap.Height, right = -1, bottom = -1;
			for (int y = 0; y < bitmap.Height; y++)
				for (int x = 0; x < bitmap.Width; x++)
					if (IsLit(bitmap.GetPixel(x, y)))
					{
						left = Math.Min(left, x);
						top = Math.Min(top, y);
						right = Math.Max(right, x);
						bottom = Math.Max(bottom, y);
					}
			return Rectangle.FromLTRB(left, top, right + 1, bottom + 1);
		}

		private static bool AnyLit(Bitmap bitmap, int left, int top, int right, int bottom)
		{
			for (int y = top; y < bottom; y++)
				for (int x = left; x < right; x++)
					if (IsLit(bitmap.GetPixel(x, y)))
						return true;
			return false;
		}

		// The horizontal segments of a seven-segment digit (top, middle, bottom: a, g, d in
		// SevenSegments.digitalmapping) are sought in the middle third of the cell that a lit "8"
		// fills. The panel keeps its border (shown by default), whose clipping combines with each
		// character's.
		[Theory]
		[InlineData(8, "111")]
		[InlineData(0, "101")]
		[InlineData(4, "010")]
		public void DigitalPanel_LightsTheHorizontalSegmentsOfItsDigit(int digit, string topMiddleBottom)
		{
			using (DigitalPanel panel = new DigitalPanel())
			{
				panel.Size = new Size(220, 50);
				panel.Appearance.DigitalCharacterStyle = DigitalCharacterStyle.SevenSegments01;
				panel.Value = 8.0;
				Rectangle cell = LitBounds(DrawTree(panel));
				int left = cell.Left + cell.Width / 3, right = cell.Right - cell.Width / 3;
				int band = Math.Max(1, cell.Height / 10);

				panel.Value = (double)digit;
				using (Bitmap bitmap = DrawTree(panel))
				{
					string lit =
						(AnyLit(bitmap, left, cell.Top, right, cell.Top + band) ? "1" : "0") +
						(AnyLit(bitmap, left, cell.Top + cell.Height / 2 - band, right, cell.Top + cell.Height / 2 + band) ? "1" : "0") +
						(AnyLit(bitmap, left, cell.Bottom - band, right, cell.Bottom) ? "1" : "0");

					Assert.Equal(topMiddleBottom, lit);
				}
			}
		}

		// The needle's angle, counter-clockwise from the right with y upwards, from its base to the
		// red pixel farthest from the middle of the control.
		private static double NeedleAngle(Bitmap bitmap)
		{
			List<Point> red = new List<Point>();
			for (int y = 0; y < bitmap.Height; y++)
				for (int x = 0; x < bitmap.Width; x++)
				{
					Color c = bitmap.GetPixel(x, y);
					if (c.R > 150 && c.G < 100 && c.B < 100)
						red.Add(new Point(x, y));
				}
			Assert.NotEmpty(red);

			Point tip = Farthest(red, new Point(bitmap.Width / 2, bitmap.Height / 2));
			Point pivot = Farthest(red, tip);
			double angle = Math.Atan2(pivot.Y - tip.Y, tip.X - pivot.X) * 180 / Math.PI;
			return angle < 0 ? angle + 360 : angle;
		}

		private static Point Farthest(List<Point> points, Point from)
		{
			Point farthest = from;
			double distance = -1;
			foreach (Point p in points)
			{
				double d = Math.Pow(p.X - from.X, 2) + Math.Pow(p.Y - from.Y, 2);
				if (d > distance)
				{
					distance = d;
					farthest = p;
				}
			}
			return farthest;
		}

		// The default scale runs from 225 degrees over a sweep of -270 for 0 to 100.
		[Fact]
		public void RadialGauge_DrawsItsNeedleAtTheAngleOfItsValue()
		{
			using (RadialGauge gauge = new RadialGauge())
			{
				gauge.Size = new Size(300, 300);

				gauge.MainIndicator.Value = 20.0;
				double at20;
				using (Bitmap bitmap = DrawTree(gauge))
					at20 = NeedleAngle(bitmap);

				gauge.MainIndicator.Value = 70.0;
				double at70;
				using (Bitmap bitmap = DrawTree(gauge))
					at70 = NeedleAngle(bitmap);

				Assert.InRange(at20, 171 - 6, 171 + 6);
				Assert.InRange(at70, 36 - 6, 36 + 6);
			}
		}

		// The loaders read the text files embedded in Res/DigitalMappings.resources and
		// Res/Palettes.resources; segments run a b c d e f g (top clockwise, middle last). Each
		// thousand marker style names its own image.
		[Fact]
		public void ResourceLibrary_LoadsTheDigitalMappingAndPaletteFromTheEmbeddedResources()
		{
			Assembly assembly = typeof(BaseGauge).Assembly;
			Assert.Contains("DravoTec.WinForms.Gauge.Res.DigitalMappings.resources", assembly.GetManifestResourceNames());
			Assert.Contains("DravoTec.WinForms.Gauge.Res.Palettes.resources", assembly.GetManifestResourceNames());

			DigitalMapping mapping = (DigitalMapping)Invoke(ResourceLibrary.Current, typeof(ResourceLibrary), "GetDigitalMapping", DigitalMappingType.SevenSegments);
			Assert.Equal(7, mapping.DefinitionLength);
			Assert.Equal(new[] { true, true, true, true, true, true, true }, mapping['8']);
			Assert.Equal(new[] { false, true, true, false, false, false, false }, mapping['1']);
			Assert.Equal(new[] { false, false, false, false, false, false, true }, mapping['-']);

			object palette = Invoke(ResourceLibrary.Current, typeof(ResourceLibrary), "GetPalette", Palette.Default);
			Type targets = assembly.GetType("DravoTec.WinForms.Gauge.Customization.PaletteMappingTarget");
			Color indicator = (Color)Invoke(palette, palette.GetType(), "GetColor", Enum.Parse(targets, "Indicator"));
			Color character = (Color)Invoke(palette, palette.GetType(), "GetColor", Enum.Parse(targets, "NumericalCharacter"));
			Assert.Equal(Color.FromArgb(200, 32, 32).ToArgb(), indicator.ToArgb());
			Assert.Equal(Color.FromArgb(16, 16, 16).ToArgb(), character.ToArgb());

			MetaDataThousandMarker italic = (MetaDataThousandMarker)Invoke(ResourceLibrary.Current, typeof(ResourceLibrary), "GetThousandMarker", ThousandMarkerStyle.Italic);
			object image = typeof(MetaDataThousandMarker).GetProperty("Image", Members).GetValue(italic, null);
			Assert.Equal("ThousandMarkerItalic", image.GetType().GetProperty("ImageName").GetValue(image, null));
			// The event list locks on the library's own lock object.
			object events = typeof(ResourceLibrary).GetProperty("Events", Members).GetValue(ResourceLibrary.Current, null);
			Assert.Same(ResourceLibrary.Current.SyncRoot, events.GetType().GetProperty("SyncRoot").GetValue(events, null));
		}
	}
}
