// Tests of the chart control stand-in (../Chart.cs): what the program's charts rely on.
using System.Drawing;
using DravoTec.WinForms;
using Xunit;

/// <summary>
/// Draws a 600x400 chart into a bitmap and counts pixels of a series colour per area: two series
/// must each appear only in their own pane's band, with rows 180 to 219 uncounted, and values of
/// 500 must vanish once AxisY spans 0 to 100.
/// </summary>
public class ChartTests
{
    private static int Count(Bitmap bitmap, Rectangle area, Color color)
    {
        int n = 0;
        for (int x = area.Left; x < area.Right; x++)
            for (int y = area.Top; y < area.Bottom; y++)
                if (bitmap.GetPixel(x, y).ToArgb() == color.ToArgb()) n++;
        return n;
    }

    /// <summary>Two series from the data table, each in its own pane (top and bottom half) and its own colour.</summary>
    [Fact]
    public void DrawsEachSeriesInItsPaneInItsColour()
    {
        using (Chart chart = new Chart { Size = new Size(600, 400) })
        using (Bitmap bitmap = new Bitmap(600, 400))
        {
            chart.LegendBox.Visible = false;
            chart.Panes.AddRange(new[] { chart.MainPane, new Pane() });
            chart.Data.Series = 2;
            chart.Data.Points = 20;
            for (int p = 0; p < 20; p++)
            {
                chart.Data[0, p] = 100 + p;
                chart.Data[1, p] = 50 - p;
            }
            chart.Series[0].Color = Color.Red;
            chart.Series[1].Color = Color.Blue;
            chart.Series[1].Pane = chart.Panes[1];

            chart.DrawToBitmap(bitmap, new Rectangle(0, 0, 600, 400));

            Rectangle top = new Rectangle(0, 0, 600, 180), bottom = new Rectangle(0, 220, 600, 180);
            Assert.True(Count(bitmap, top, Color.Red) > 100);
            Assert.Equal(0, Count(bitmap, bottom, Color.Red));
            Assert.True(Count(bitmap, bottom, Color.Blue) > 100);
            Assert.Equal(0, Count(bitmap, top, Color.Blue));
        }
    }

    /// <summary>A pane's set Y range wins over its data: values above Max fall outside the plot.</summary>
    [Fact]
    public void SetRangeOfAPaneClipsValuesOutsideIt()
    {
        using (Chart chart = new Chart { Size = new Size(600, 400) })
        using (Bitmap bitmap = new Bitmap(600, 400))
        {
            chart.LegendBox.Visible = false;
            chart.Data.Series = 1;
            chart.Data.Points = 2;
            chart.Data[0, 0] = 500;
            chart.Data[0, 1] = 500;
            chart.Series[0].Color = Color.Red;

            chart.DrawToBitmap(bitmap, new Rectangle(0, 0, 600, 400));
            Assert.True(Count(bitmap, new Rectangle(0, 0, 600, 400), Color.Red) > 100);

            chart.AxisY.Min = 0;
            chart.AxisY.Max = 100;
            chart.DrawToBitmap(bitmap, new Rectangle(0, 0, 600, 400));
            Assert.Equal(0, Count(bitmap, new Rectangle(0, 0, 600, 400), Color.Red));
        }
    }
}
