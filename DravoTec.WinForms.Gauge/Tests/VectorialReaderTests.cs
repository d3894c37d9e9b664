using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Text;
using DravoTec.WinForms.Gauge;
using Xunit;

namespace DravoTec.WinForms.Gauge.Tests
{
	/// <summary>
	/// Loading svg text into the vectorial engine's image state, which is internal, so it is
	/// reached by reflection.
	/// </summary>
	public class VectorialReaderTests
	{
		private const BindingFlags Members = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

		private static RectangleF LoadBounds(string svg, string box = "BoundingBox")
		{
			object state = Load(svg);
			return (RectangleF)state.GetType().GetProperty(box, Members).GetValue(state, null);
		}

		private static object Load(string svg)
		{
			Type type = typeof(BaseGauge).Assembly.GetType("DravoTec.WinForms.Gauge.VectorialEngine.VectorialImageState", true);
			object state = Activator.CreateInstance(type, true);
			using (StreamReader reader = new StreamReader(new MemoryStream(Encoding.UTF8.GetBytes(svg))))
			{
				try
				{
					type.GetMethod("Load", new[] { typeof(StreamReader) }).Invoke(state, new object[] { reader });
				}
				catch (TargetInvocationException e)
				{
					throw e.InnerException;
				}
			}
			return state;
		}

		// A line break between two points separates them as a space does.
		[Fact]
		public void Polygon_PointsSplitOverLines_AreReadAsSeparatePoints()
		{
			RectangleF bounds = LoadBounds("<svg width=\"20\" height=\"10\"><polygon points=\"0,0 20,0\r\n20,10 0,10\"/></svg>");

			Assert.Equal(new RectangleF(0, 0, 20, 10), bounds);
		}

		// A space after the comma does not lose the minus sign of y.
		[Fact]
		public void Path_NegativeYAfterCommaAndSpace_KeepsItsSign()
		{
			RectangleF bounds = LoadBounds("<svg width=\"20\" height=\"20\"><path d=\"M0,0L20, -10L20,10z\"/></svg>");

			Assert.Equal(new RectangleF(0, -10, 20, 20), bounds);
		}

		// A stroke 4 wide reaches 2 beyond each edge of the shape.
		[Fact]
		public void Rect_WithItsOwnStroke_WidensThePenBoundingBox()
		{
			RectangleF bounds = LoadBounds("<svg width=\"20\" height=\"10\"><rect width=\"20\" height=\"10\" style=\"stroke:#000000;stroke-width:4\"/></svg>", "PenBoundingBox");

			Assert.Equal(new RectangleF(-2, -2, 24, 14), bounds);
		}

		// A corner radius given as rx alone rounds both axes of the corners.
		[Fact]
		public void Rect_WithCornerRadius_IsRounded()
		{
			object state = Load("<svg width=\"20\" height=\"10\"><rect width=\"20\" height=\"10\" rx=\"4\"/></svg>");
			object shapes = state.GetType().GetField("m_factories", Members).GetValue(state);
			object rect = shapes.GetType().GetProperty("Item").GetValue(shapes, new object[] { 0 });

			Assert.Equal(new SizeF(4, 4), rect.GetType().GetProperty("RoundSize", Members).GetValue(rect, null));
		}
	}
}
