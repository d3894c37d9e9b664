// Stand-in, part of the chart control stand-in (see Chart.cs): the edge a chart's legend or data grid is docked to.
namespace DravoTec.WinForms
{
    public enum DockArea
    {
        Bottom,
        Top
    }
}
