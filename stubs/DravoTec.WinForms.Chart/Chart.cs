// Stand-in for the DravoTec.WinForms chart control, a third-party line-chart component that part 003 (the program)
// draws its live and report charts with and that is not in the tree. It has only the members the program uses:
// a data table (series x points, one label per point), series drawn as lines in stacked panes, each pane with its
// own Y range, titles, legend, a data grid, series colours that read back, and one-page printing with preview.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace DravoTec.WinForms
{
    public class Chart : Control, ISupportInitialize
    {
        public Chart()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            BackColor = Color.White;
            MainPane = new Pane();
            Panes = new PaneCollection();
            Panes.AddRange(new[] { MainPane });
            Data = new ChartData(this);
            Series = new SeriesCollection();
            Printer = new ChartPrinter(this);
        }

        public Axis AxisX { get; } = new Axis();
        /// <summary>The Y axis of the main pane.</summary>
        public Axis AxisY { get { return MainPane.AxisY; } }
        public Pane MainPane { get; }
        public PaneCollection Panes { get; }
        public TitleCollection Titles { get; } = new TitleCollection();
        public ChartData Data { get; }
        public SeriesCollection Series { get; }
        public DataGridOptions DataGrid { get; } = new DataGridOptions();
        public LegendBoxOptions LegendBox { get; } = new LegendBoxOptions();
        public ToolBarOptions ToolBar { get; } = new ToolBarOptions();
        public RandomDataOptions RandomData { get; } = new RandomDataOptions();
        public ChartPrinter Printer { get; }
        public Adornments.SimpleBorder Border { get; set; }
        /// <summary>Kept for the designer; the stand-in draws no crosshairs.</summary>
        public bool Crosshairs { get; set; }

        public void BeginInit() { }
        public void EndInit() { Invalidate(); }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Draw(e.Graphics, ClientRectangle);
        }

        /// <summary>Draws the whole chart into the given rectangle (screen, bitmap or printed page).</summary>
        internal void Draw(Graphics g, Rectangle bounds)
        {
            using (SolidBrush back = new SolidBrush(BackColor)) g.FillRectangle(back, bounds);
            Rectangle area = Rectangle.Inflate(bounds, -6, -6);
            Font font = Font;

            foreach (TitleDockable title in Titles)
            {
                string text = (title.Text ?? "").TrimEnd();
                if (text.Length == 0) continue;
                int h = (int)Math.Ceiling(g.MeasureString(text, font, area.Width).Height);
                DrawText(g, text, font, Brushes.Black, new RectangleF(area.X, area.Y, area.Width, h), StringAlignment.Center, StringAlignment.Near);
                area = new Rectangle(area.X, area.Y + h + 4, area.Width, area.Height - h - 4);
            }

            List<int> shown = new List<int>();
            for (int s = 0; s < Data.Series; s++)
                if (PaneOf(s).Visible && !string.IsNullOrEmpty(Series[s].Text)) shown.Add(s);

            if (LegendBox.Visible && shown.Count > 0)
            {
                int h = font.Height + 6;
                int y = LegendBox.Dock == DockArea.Top ? area.Y : area.Bottom - h;
                int x = area.X;
                foreach (int s in shown)
                {
                    using (Pen pen = new Pen(Series[s].Color, 3)) g.DrawLine(pen, x, y + h / 2, x + 20, y + h / 2);
                    string text = Series[s].Text ?? "";
                    DrawText(g, text, font, Brushes.Black, x + 24, y + 3);
                    x += 40 + (int)g.MeasureString(text, font).Width;
                }
                area = LegendBox.Dock == DockArea.Top
                    ? new Rectangle(area.X, area.Y + h, area.Width, area.Height - h)
                    : new Rectangle(area.X, area.Y, area.Width, area.Height - h);
            }

            if (DataGrid.Visible && Data.Points > 0 && shown.Count > 0)
            {
                int rowH = font.Height + 2;
                int h = Math.Min(rowH * (shown.Count + 1) + 1, area.Height * DataGrid.MaxSizePercentage / 100);
                Rectangle grid = DataGrid.Dock == DockArea.Top
                    ? new Rectangle(area.X, area.Y, area.Width, h)
                    : new Rectangle(area.X, area.Bottom - h, area.Width, h);
                DrawGrid(g, grid, shown, rowH);
                area = DataGrid.Dock == DockArea.Top
                    ? new Rectangle(area.X, area.Y + h + 4, area.Width, area.Height - h - 4)
                    : new Rectangle(area.X, area.Y, area.Width, area.Height - h - 4);
            }

            string xTitle = (AxisX.Title.Text ?? "").TrimEnd();
            if (xTitle.Length > 0)
            {
                Font tf = AxisX.Title.Font ?? font;
                int h = (int)Math.Ceiling(g.MeasureString(xTitle, tf, area.Width).Height);
                DrawText(g, xTitle, tf, Brushes.Black, new RectangleF(area.X, area.Bottom - h, area.Width, h), StringAlignment.Center, StringAlignment.Near);
                area = new Rectangle(area.X, area.Y, area.Width, area.Height - h - 2);
            }

            Font xf = AxisX.Font ?? font;
            bool vertical = AxisX.LabelAngle == 90 || AxisX.LabelAngle == -90;
            int labelBand = xf.Height + 4;
            if (vertical)
                foreach (string label in Data.Labels)
                    labelBand = Math.Max(labelBand, (int)g.MeasureString(label ?? "", xf).Width + 4);
            area = new Rectangle(area.X, area.Y, area.Width, area.Height - labelBand);

            List<Pane> panes = new List<Pane>();
            foreach (Pane p in Panes) if (p.Visible) panes.Add(p);
            if (panes.Count > 0 && area.Width > 80 && area.Height > 20)
            {
                int paneH = area.Height / panes.Count;
                Rectangle plot = Rectangle.Empty;
                for (int k = 0; k < panes.Count; k++)
                {
                    plot = DrawPane(g, panes[k], new Rectangle(area.X, area.Y + k * paneH, area.Width, paneH - 4), font);
                }
                DrawXLabels(g, plot, xf, vertical);
            }

            if (Border != null)
                using (Pen pen = new Pen(Border.Color)) g.DrawRectangle(pen, bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1);
        }

        private Pane PaneOf(int series)
        {
            return Series[series].Pane ?? MainPane;
        }

        /// <summary>The pane's Y range: the bounds that are set, the others from its series' values.</summary>
        private void Range(Pane pane, out double min, out double max)
        {
            double lo = double.PositiveInfinity, hi = double.NegativeInfinity;
            for (int s = 0; s < Data.Series; s++)
            {
                if (PaneOf(s) != pane) continue;
                for (int p = 0; p < Data.Points; p++)
                {
                    double v = Data[s, p];
                    if (double.IsNaN(v)) continue;
                    lo = Math.Min(lo, v);
                    hi = Math.Max(hi, v);
                }
            }
            if (double.IsInfinity(lo)) { lo = 0; hi = 1; }
            min = double.IsNaN(pane.AxisY.Min) ? lo : pane.AxisY.Min;
            max = double.IsNaN(pane.AxisY.Max) ? hi : pane.AxisY.Max;
            if (pane.AxisY.ForceZero) { min = Math.Min(min, 0); max = Math.Max(max, 0); }
            if (max <= min) { min -= 1; max += 1; }
        }

        private Rectangle DrawPane(Graphics g, Pane pane, Rectangle r, Font font)
        {
            string title = pane.Title.Text ?? "";
            if (title.Length > 0)
            {
                DrawText(g, title, font, Brushes.Black, r.X + 70, r.Y);
                r = new Rectangle(r.X, r.Y + font.Height + 2, r.Width, r.Height - font.Height - 2);
            }
            Rectangle plot = new Rectangle(r.X + 70, r.Y + font.Height / 2, r.Width - 80, r.Height - font.Height);
            if (plot.Height < 4) return plot;

            double min, max;
            Range(pane, out min, out max);
            string format = "N" + pane.AxisY.LabelsFormat.Decimals.ToString(CultureInfo.InvariantCulture);
            using (Pen grid = new Pen(Color.Gainsboro))
            {
                for (int i = 0; i <= 4; i++)
                {
                    float y = plot.Bottom - i * plot.Height / 4f;
                    g.DrawLine(grid, plot.Left, y, plot.Right, y);
                    DrawText(g, (min + i * (max - min) / 4).ToString(format), font, Brushes.Black, new RectangleF(r.X + 14, y - font.Height, 54, 2 * font.Height), StringAlignment.Far, StringAlignment.Center);
                }
            }
            string yTitle = pane.AxisY.Title.Text ?? "";
            if (yTitle.Length > 0)
            {
                // Written turned a quarter, reading downwards, centred along the plot's left edge.
                SizeF size = g.MeasureString(yTitle, font);
                System.Drawing.Drawing2D.GraphicsState state = g.Save();
                g.TranslateTransform(r.X + size.Height, plot.Top + (plot.Height - size.Width) / 2);
                g.RotateTransform(90);
                DrawText(g, yTitle, font, Brushes.Black, 0, 0);
                g.Restore(state);
            }
            g.DrawRectangle(Pens.Gray, plot);

            Region clip = g.Clip;
            g.SetClip(plot, System.Drawing.Drawing2D.CombineMode.Intersect);
            for (int s = 0; s < Data.Series; s++)
            {
                if (PaneOf(s) != pane) continue;
                using (Pen pen = new Pen(Series[s].Color, 1.5f))
                {
                    PointF? last = null;
                    for (int p = 0; p < Data.Points; p++)
                    {
                        double v = Data[s, p];
                        if (double.IsNaN(v)) { last = null; continue; }
                        PointF pt = new PointF(XOf(plot, p), (float)(plot.Bottom - (v - min) / (max - min) * plot.Height));
                        if (last.HasValue) g.DrawLine(pen, last.Value, pt);
                        else if (Data.Points == 1) g.FillEllipse(new SolidBrush(Series[s].Color), pt.X - 2, pt.Y - 2, 4, 4);
                        last = pt;
                    }
                }
            }
            g.Clip = clip;
            return plot;
        }

        private float XOf(Rectangle plot, int point)
        {
            return Data.Points <= 1 ? plot.Left + plot.Width / 2f : plot.Left + point * plot.Width / (float)(Data.Points - 1);
        }

        /// <summary>Writes as many point labels under the lowest pane as fit without overlapping.</summary>
        private void DrawXLabels(Graphics g, Rectangle plot, Font font, bool vertical)
        {
            int count = Math.Min(Data.Labels.Count, Data.Points);
            if (count == 0) return;
            float widest = 1;
            for (int p = 0; p < count; p++)
                widest = Math.Max(widest, vertical ? font.Height : g.MeasureString(Data.Labels[p] ?? "", font).Width + 6);
            int step = Math.Max(1, (int)Math.Ceiling(widest / Math.Max(1f, plot.Width / (float)Math.Max(1, count - 1))));
            for (int p = 0; p < count; p += step)
            {
                string label = Data.Labels[p] ?? "";
                float x = XOf(plot, p);
                SizeF size = g.MeasureString(label, font);
                if (!vertical)
                {
                    DrawText(g, label, font, Brushes.Black, x - size.Width / 2, plot.Bottom + 2);
                    continue;
                }
                System.Drawing.Drawing2D.GraphicsState state = g.Save();
                g.TranslateTransform(x, plot.Bottom + 2);
                g.RotateTransform(90);
                DrawText(g, label, font, Brushes.Black, 0, -size.Height / 2);
                g.Restore(state);
            }
        }

        /// <summary>
        /// The size text is drawn at, against its measured size: 72/96 on a printer page, where libgdiplus draws
        /// text 96/72 too large (ChartPrinter sets it while it prints); 1 elsewhere.
        /// </summary>
        internal float TextScale = 1f;

        /// <summary>
        /// Writes text with its top left corner at (x, y). The origin is moved there first: on a printer page
        /// libgdiplus puts a string drawn away from the origin at 4/3 of its place (96/72), and clips one laid out
        /// in a rectangle away, so most text was missing from the printout.
        /// </summary>
        private void DrawText(Graphics g, string text, Font font, Brush brush, float x, float y)
        {
            System.Drawing.Drawing2D.GraphicsState state = g.Save();
            g.TranslateTransform(x, y);
            if (TextScale != 1f) g.ScaleTransform(TextScale, TextScale);
            g.DrawString(text, font, brush, 0, 0);
            g.Restore(state);
        }

        /// <summary>Writes each line of the text aligned in the rectangle, through the other DrawText.</summary>
        private void DrawText(Graphics g, string text, Font font, Brush brush, RectangleF r, StringAlignment align, StringAlignment lineAlign)
        {
            string[] lines = text.Replace("\r", "").Split('\n');
            float lineH = g.MeasureString("Ag", font).Height;
            float y = lineAlign == StringAlignment.Center ? r.Y + (r.Height - lines.Length * lineH) / 2
                : lineAlign == StringAlignment.Far ? r.Bottom - lines.Length * lineH : r.Y;
            foreach (string line in lines)
            {
                float w = g.MeasureString(line, font).Width;
                float x = align == StringAlignment.Center ? r.X + (r.Width - w) / 2 : align == StringAlignment.Far ? r.Right - w : r.X;
                DrawText(g, line, font, brush, x, y);
                y += lineH;
            }
        }

        /// <summary>A table under (or above) the plot: one row per series, one column per point, as many as fit.</summary>
        private void DrawGrid(Graphics g, Rectangle grid, List<int> shown, int rowH)
        {
            Font font = Font;
            int nameW = 60;
            foreach (int s in shown) nameW = Math.Max(nameW, (int)g.MeasureString(Series[s].Text ?? "", font).Width + 6);
            int colW = 50;
            for (int p = 0; p < Data.Points && p < 200; p++)
            {
                if (p < Data.Labels.Count) colW = Math.Max(colW, (int)g.MeasureString(Data.Labels[p] ?? "", font).Width + 6);
                foreach (int s in shown) colW = Math.Max(colW, (int)g.MeasureString(Cell(s, p), font).Width + 6);
            }
            int cols = Math.Max(0, Math.Min(Data.Points, (grid.Width - nameW) / colW));
            int rows = Math.Min(shown.Count + 1, grid.Height / rowH);
            Region clip = g.Clip;
            g.SetClip(grid, System.Drawing.Drawing2D.CombineMode.Intersect);
            for (int row = 0; row < rows; row++)
            {
                int y = grid.Y + row * rowH;
                g.DrawLine(Pens.Silver, grid.X, y, grid.X + nameW + cols * colW, y);
                if (row > 0) DrawText(g, Series[shown[row - 1]].Text ?? "", font, new SolidBrush(Series[shown[row - 1]].Color), grid.X + 2, y + 1);
                for (int c = 0; c < cols; c++)
                {
                    string text = row == 0 ? (c < Data.Labels.Count ? Data.Labels[c] : "") : Cell(shown[row - 1], c);
                    DrawText(g, text ?? "", font, Brushes.Black, grid.X + nameW + c * colW + 2, y + 1);
                }
            }
            for (int c = 0; c <= cols; c++)
                g.DrawLine(Pens.Silver, grid.X + nameW + c * colW, grid.Y, grid.X + nameW + c * colW, grid.Y + rows * rowH);
            g.Clip = clip;
        }

        private string Cell(int series, int point)
        {
            double v = Data[series, point];
            if (double.IsNaN(v)) return "";
            if (DataGrid.UseRawData) return v.ToString(CultureInfo.CurrentCulture);
            return v.ToString("N" + PaneOf(series).AxisY.LabelsFormat.Decimals.ToString(CultureInfo.InvariantCulture));
        }
    }
}
