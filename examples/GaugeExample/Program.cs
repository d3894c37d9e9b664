using System;
using System.Drawing;
using System.Windows.Forms;
using DravoTec.WinForms.Gauge;

namespace GaugeExample
{
	/// <summary>
	/// One window with part 002's gauges: a radial gauge, a horizontal and a vertical linear gauge and a
	/// digital panel. Their values are set at start and changed by a timer.
	/// </summary>
	internal sealed class MainForm : Form
	{
		private readonly RadialGauge radial = new RadialGauge();
		private readonly HorizontalGauge horizontal = new HorizontalGauge();
		private readonly VerticalGauge vertical = new VerticalGauge();
		private readonly DigitalPanel digital = new DigitalPanel();
		private readonly Timer timer = new Timer();
		private int tick;

		public MainForm()
		{
			Text = "Part 002 gauges";
			ClientSize = new Size(520, 380);

			radial.Location = new Point(10, 10);
			horizontal.Location = new Point(220, 10);
			vertical.Location = new Point(220, 90);
			digital.Location = new Point(10, 220);

			// Each gauge's main scale spans 0..100; its main indicator (needle or filler) is created
			// on first use and holds the value.
			foreach (Gauge gauge in new Gauge[] { radial, horizontal, vertical })
			{
				Scale scale = gauge.GetMainScale();
				scale.Min = 0;
				scale.Max = 100;
				gauge.MainValue = 40.0;
			}
			digital.ValueFormat = "0.0";
			digital.Value = 40.0;

			Controls.AddRange(new Control[] { radial, horizontal, vertical, digital });

			timer.Interval = 500;
			timer.Tick += new EventHandler(timer_Tick);
			timer.Start();
		}

		private void timer_Tick(object sender, EventArgs e)
		{
			tick++;
			double value = 50 + 45 * Math.Sin(tick / 4.0);
			radial.MainValue = value;
			horizontal.MainValue = value;
			vertical.MainValue = 100 - value;
			digital.Value = value;
			Console.WriteLine("tick {0}: {1:0.0}", tick, value);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
				timer.Dispose();
			base.Dispose(disposing);
		}
	}

	internal static class Program
	{
		[STAThread]
		private static void Main()
		{
			Application.EnableVisualStyles();
			Application.Run(new MainForm());
		}
	}
}
