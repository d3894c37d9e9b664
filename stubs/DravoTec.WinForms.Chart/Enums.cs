// Stand-in, part of the chart control stand-in (see Chart.cs): the option values the program sets on the chart.
namespace DravoTec.WinForms
{
    /// <summary>How an axis writes its tick labels.</summary>
    public enum AxisFormat
    {
        Number
    }

    /// <summary>The mark drawn at each point of a series; the stand-in draws lines only.</summary>
    public enum MarkerShape
    {
        None
    }

    /// <summary>Page orientation of a printed chart.</summary>
    public enum PageOrientation
    {
        Portrait,
        Landscape
    }
}

namespace DravoTec.WinForms.Adornments
{
    public enum SimpleBorderType
    {
        Color
    }

    /// <summary>A one-pixel frame around the chart in the given colour.</summary>
    public class SimpleBorder
    {
        internal readonly SimpleBorderType Type;
        internal readonly System.Drawing.Color Color;

        public SimpleBorder(SimpleBorderType type, System.Drawing.Color color)
        {
            Type = type;
            Color = color;
        }
    }
}
