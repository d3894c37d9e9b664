// Stand-in, part of the chart control stand-in (see Chart.cs): the objects the chart hands out (axes, panes, titles,
// the data table, series attributes, legend, data grid, printer), each with the members the program uses.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows.Forms;

namespace DravoTec.WinForms
{
    /// <summary>A caption: pane heading or axis title.</summary>
    public class Title
    {
        public string Text { get; set; } = "";
        public Font Font { get; set; }
    }

    /// <summary>A block of text above the plot; several lines are allowed.</summary>
    public class TitleDockable
    {
        public string Text { get; set; } = "";
    }

    public class LabelsFormat
    {
        public int Decimals { get; set; } = 0;
        public AxisFormat Format { get; set; } = AxisFormat.Number;
    }

    /// <summary>An axis. Min and Max are NaN until set; an unset bound follows the data.</summary>
    public class Axis
    {
        public Font Font { get; set; }
        public int LabelAngle { get; set; }
        public Title Title { get; } = new Title();
        public bool ForceZero { get; set; }
        public LabelsFormat LabelsFormat { get; } = new LabelsFormat();
        public bool AutoScale { get; set; } = true;
        public double Min { get; set; } = double.NaN;
        public double Max { get; set; } = double.NaN;
    }

    /// <summary>One stacked plot area with its own Y axis.</summary>
    public class Pane
    {
        public Axis AxisY { get; } = new Axis();
        public Title Title { get; } = new Title();
        public bool Visible { get; set; } = true;
    }

    public class PaneCollection : IEnumerable<Pane>
    {
        internal readonly List<Pane> Items = new List<Pane>();

        public Pane this[int index] { get { return Items[index]; } }

        /// <summary>Adds the panes not already in the chart (the designer passes MainPane again).</summary>
        public void AddRange(Pane[] panes)
        {
            foreach (Pane p in panes)
                if (!Items.Contains(p)) Items.Add(p);
        }

        public IEnumerator<Pane> GetEnumerator() { return Items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return Items.GetEnumerator(); }
    }

    public class TitleCollection : IEnumerable<TitleDockable>
    {
        internal readonly List<TitleDockable> Items = new List<TitleDockable>();

        public TitleDockable this[int index] { get { return Items[index]; } }

        public void AddRange(TitleDockable[] titles) { Items.AddRange(titles); }

        public IEnumerator<TitleDockable> GetEnumerator() { return Items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return Items.GetEnumerator(); }
    }

    /// <summary>The data table: Series x Points Y values (NaN = no value) and one X label per point.</summary>
    public class ChartData
    {
        private readonly Chart m_chart;
        private double[,] m_values = new double[0, 0];

        internal ChartData(Chart chart) { m_chart = chart; }

        public List<string> Labels { get; } = new List<string>();

        public int Series
        {
            get { return m_values.GetLength(0); }
            set { Resize(value, Points); }
        }

        public int Points
        {
            get { return m_values.GetLength(1); }
            set { Resize(Series, value); }
        }

        public double this[int series, int point]
        {
            get { return m_values[series, point]; }
            set
            {
                if (series >= Series || point >= Points) Resize(Math.Max(Series, series + 1), Math.Max(Points, point + 1));
                m_values[series, point] = value;
                m_chart.Invalidate();
            }
        }

        public void Clear()
        {
            m_values = new double[0, 0];
            Labels.Clear();
            m_chart.Invalidate();
        }

        private void Resize(int series, int points)
        {
            double[,] values = new double[series, points];
            for (int s = 0; s < series; s++)
                for (int p = 0; p < points; p++)
                    values[s, p] = s < Series && p < Points ? m_values[s, p] : double.NaN;
            m_values = values;
            m_chart.Invalidate();
        }
    }

    /// <summary>How one series is drawn. A series with no Pane is drawn in the chart's MainPane.</summary>
    public class SeriesAttributes
    {
        private static readonly Color[] s_defaultColors = { Color.RoyalBlue, Color.ForestGreen, Color.Firebrick, Color.DarkOrange };

        internal SeriesAttributes(int index) { Color = s_defaultColors[index % s_defaultColors.Length]; }

        public Color Color { get; set; }
        public int MarkerSize { get; set; } = 1;
        public MarkerShape MarkerShape { get; set; } = MarkerShape.None;
        public Pane Pane { get; set; }
        public string Text { get; set; } = "";
    }

    /// <summary>Series attributes by index; asking for a series not seen yet creates it.</summary>
    public class SeriesCollection
    {
        private readonly List<SeriesAttributes> m_items = new List<SeriesAttributes>();

        public SeriesAttributes this[int index]
        {
            get
            {
                while (m_items.Count <= index) m_items.Add(new SeriesAttributes(m_items.Count));
                return m_items[index];
            }
        }
    }

    public class DataGridOptions
    {
        public bool Visible { get; set; }
        /// <summary>True: cells show the stored values as they are; false: in the pane's axis format.</summary>
        public bool UseRawData { get; set; }
        public bool AutoSize { get; set; }
        /// <summary>Largest share of the chart's height the grid may take.</summary>
        public int MaxSizePercentage { get; set; } = 30;
        public DockArea Dock { get; set; } = DockArea.Bottom;
    }

    public class LegendBoxOptions
    {
        public bool Visible { get; set; } = true;
        public DockArea Dock { get; set; } = DockArea.Bottom;
    }

    /// <summary>Kept for the designer; the stand-in has no tool bar.</summary>
    public class ToolBarOptions
    {
        public bool Visible { get; set; }
    }

    /// <summary>Kept for the designer; the stand-in shows no design-time data.</summary>
    public class RandomDataOptions
    {
        public int Points { get; set; }
        public int Series { get; set; }
    }

    /// <summary>Prints the chart as one page through System.Drawing.Printing.</summary>
    public class ChartPrinter
    {
        private readonly Chart m_chart;

        internal ChartPrinter(Chart chart) { m_chart = chart; }

        public Margins Margins { get; set; } = new Margins(100, 100, 100, 100);
        public PageOrientation Orientation { get; set; } = PageOrientation.Portrait;
        /// <summary>True: the chart is scaled to fit inside the margins; false: printed at screen size.</summary>
        public bool Compress { get; set; }

        /// <summary>Opens a print preview of the page; from there it can be printed.</summary>
        public void PrintPreview()
        {
            // With no printer, PrintDocument has no page settings and the preview would throw or block.
            if (PrinterSettings.InstalledPrinters.Count == 0)
            {
                MessageBox.Show("No printers are installed.", "Print Preview", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            // A preview window of its own: the print button of Mono's PrintPreviewDialog does not print.
            using (PrintDocument doc = new PrintDocument())
            using (Form dialog = new Form())
            {
                doc.DocumentName = m_chart.Name;
                doc.DefaultPageSettings.Margins = Margins;
                doc.PrintPage += PrintPage;
                PrintPreviewControl preview = new PrintPreviewControl { Dock = DockStyle.Fill, Document = doc, AutoZoom = true };
                ToolStrip tools = new ToolStrip();
                tools.Items.Add("Print", null, (sender, e) =>
                {
                    doc.PrintController = new StandardPrintController();  // the preview left its own controller there
                    doc.Print();
                });
                tools.Items.Add("Close", null, (sender, e) => dialog.Close());
                dialog.Text = "Print Preview";
                dialog.ClientSize = new Size(800, 600);
                dialog.StartPosition = FormStartPosition.CenterParent;
                dialog.Controls.Add(preview);
                dialog.Controls.Add(tools);
                dialog.ShowDialog(m_chart.FindForm());
            }
        }

        /// <summary>
        /// The page is asked for in portrait (Mono keeps a portrait sheet whatever the setting), and a
        /// landscape chart is drawn turned a quarter on it, with the margins taken on the turned page.
        /// </summary>
        private void PrintPage(object sender, PrintPageEventArgs e)
        {
            Rectangle page = e.MarginBounds;
            if (Orientation == PageOrientation.Landscape)
            {
                Rectangle sheet = e.PageBounds;
                e.Graphics.TranslateTransform(sheet.Width, 0);
                e.Graphics.RotateTransform(90);
                page = new Rectangle(Margins.Left, Margins.Top, sheet.Height - Margins.Left - Margins.Right, sheet.Width - Margins.Top - Margins.Bottom);
            }
            Size size = m_chart.Size;
            float scale = Compress ? Math.Min(page.Width / (float)size.Width, page.Height / (float)size.Height) : 1f;
            e.Graphics.SetClip(page);
            e.Graphics.TranslateTransform(page.Left, page.Top);
            e.Graphics.ScaleTransform(scale, scale);
            // The preview draws on a bitmap, where text has its measured size; the printer's page does not.
            m_chart.TextScale = ((PrintDocument)sender).PrintController.IsPreview ? 1f : 72f / 96f;
            try { m_chart.Draw(e.Graphics, new Rectangle(Point.Empty, size)); }
            finally { m_chart.TextScale = 1f; }
            e.HasMorePages = false;
        }
    }
}
