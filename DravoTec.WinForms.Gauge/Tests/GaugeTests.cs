/*
 * Exercises the gauge controls through their public surface: range events raised as the main
 * indicator's value moves, export and import round trips in both file formats and across cultures,
 * performance counters switched on through internal settings reached by reflection, and a
 * calculated maximum fed by an indicator. Each test builds and disposes its own gauge, and tests
 * that change the thread culture or assembly-wide settings put them back in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Threading;
using DravoTec.WinForms.Gauge;
using DravoTec.WinForms.Gauge.CalculatedValues;
using Xunit;

namespace DravoTec.WinForms.Gauge.Tests
{
	public class GaugeTests
	{
		[Fact]
		public void SettingAValue_RaisesRangeEnteredAndRangeLeftForTheSectionsCrossed()
		{
			using (RadialGauge gauge = new RadialGauge())
			{
				Scale scale = gauge.GetMainScale();
				scale.Sections.Add(new Section(20, 40));
				scale.Sections.Add(new Section(50, 70));
				List<string> events = new List<string>();
				gauge.RangeEntered += (sender, e) => events.Add("entered " + e.Range.MinValue);
				gauge.RangeLeft += (sender, e) => events.Add("left " + e.Range.MinValue);

				// 30 lies in 20..40, so only the first section is entered; 60 then leaves it
				// before entering 50..70, which is why "left 20" comes before "entered 50".
				gauge.MainIndicator.Value = 30.0;
				gauge.MainIndicator.Value = 60.0;
				// Setting the same value again crosses no boundary, so the expected list gains no
				// event here.
				gauge.MainIndicator.Value = 60.0;
				// 90 is past 70, so only the second section is left.
				gauge.MainIndicator.Value = 90.0;

				Assert.Equal(new[] { "entered 20", "left 20", "entered 50", "left 50" }, events);
			}
		}

		// The gauge the values are read into has its scale already, as a gauge on a form has once
		// it was drawn.
		[Theory]
		[InlineData(FileFormat.Xml)]
		[InlineData(FileFormat.Binary)]
		public void RadialGauge_ExportedAndImported_KeepsItsScaleSectionsAndValue(FileFormat format)
		{
			MemoryStream stream = new MemoryStream();
			using (RadialGauge gauge = new RadialGauge())
			{
				Scale scale = gauge.GetMainScale();
				scale.Min = -10;
				scale.Max = 50;
				scale.Sections.Add(new Section(20, 40));
				gauge.MainIndicator.Value = 30.0;
				gauge.Export(format, stream);
			}
			// Rewinds the stream written by Export so Import reads it from its start; without this
			// the read would begin at the end.
			stream.Position = 0;

			using (RadialGauge copy = new RadialGauge())
			{
				copy.Import(format, stream);

				Scale scale = copy.GetMainScale();
				Assert.Equal(-10, scale.Min);
				Assert.Equal(50, scale.Max);
				Assert.Equal(20, ((Section)Assert.Single(scale.Sections)).Min);
				Assert.Equal(30.0, copy.MainIndicator.Value);
				// Visibility is checked too, so the imported scale and indicator are expected to
				// stay shown.
				Assert.True(scale.Visible);
				Assert.True(copy.MainIndicator.Visible);
			}
		}

		// A gauge saved where the decimal separator is a comma loads where it is a point.
		[Fact]
		public void RadialGauge_ExportedUnderOneCulture_KeepsItsCustomLabelsUnderAnother()
		{
			// The thread's culture is kept so the finally block can restore it; otherwise later
			// tests on this thread would run under the invariant culture.
			CultureInfo culture = Thread.CurrentThread.CurrentCulture;
			MemoryStream stream = new MemoryStream();
			try
			{
				Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
				using (RadialGauge gauge = new RadialGauge())
				{
					gauge.GetMainScale().CustomLabels[2.5] = "low";
					gauge.Export(FileFormat.Xml, stream);
				}
				stream.Position = 0;
				Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;

				using (RadialGauge copy = new RadialGauge())
				{
					copy.Import(FileFormat.Xml, stream);

					Assert.Equal("low", copy.GetMainScale().CustomLabels[2.5]);
				}
			}
			finally
			{
				Thread.CurrentThread.CurrentCulture = culture;
			}
		}

		[Theory]
		[InlineData(FileFormat.Xml)]
		[InlineData(FileFormat.Binary)]
		public void DigitalPanel_ExportedAndImported_KeepsItsValueAndFormat(FileFormat format)
		{
			MemoryStream stream = new MemoryStream();
			using (DigitalPanel panel = new DigitalPanel())
			{
				panel.Value = 42.5;
				panel.ValueFormat = "F2";
				panel.ValuePadding = 7;
				panel.Appearance.DigitalCharacterStyle = DigitalCharacterStyle.SevenSegments03;
				panel.Export(format, stream);
			}
			stream.Position = 0;

			using (DigitalPanel copy = new DigitalPanel())
			{
				copy.Import(format, stream);

				Assert.Equal(42.5, copy.Value);
				Assert.Equal("F2", copy.ValueFormat);
				Assert.Equal(7, copy.ValuePadding);
				Assert.Equal(DigitalCharacterStyle.SevenSegments03, copy.Appearance.DigitalCharacterStyle);
				Assert.True(copy.Appearance.Visible);
			}
		}

		// With performance counters on, the category that a thread's counter container creates
		// holds an average and a base counter for each timer.
		[Fact]
		public void PerformanceCounters_AreRegisteredWithTheirCategory()
		{
			Assembly assembly = typeof(BaseGauge).Assembly;
			Type settingsType = assembly.GetType("DravoTec.WinForms.Gauge.AssemblySettings", true);
			object settings = settingsType.GetProperty("Current").GetValue(null, null);
			PropertyInfo use = settingsType.GetProperty("UsePerformanceCounter");
			// The setting is shared by the whole assembly, so it is switched off again in the
			// finally block even when an assertion fails.
			use.SetValue(settings, true, null);
			try
			{
				assembly.GetType("DravoTec.WinForms.Gauge.Performance.GfxPerformance", true).GetMethod("PerformanceSummary").Invoke(null, null);

				// CounterExists takes the counter name first and the category name second.
				Assert.True(PerformanceCounterCategory.CounterExists("Avg.Drawing", "GaugeFX"));
				Assert.True(PerformanceCounterCategory.CounterExists("Base.Drawing", "GaugeFX"));
			}
			finally
			{
				use.SetValue(settings, false, null);
			}
		}

		[Fact]
		public void CalculatedMaximum_StartsFromItsInitialValue()
		{
			using (RadialGauge gauge = new RadialGauge())
			using (DigitalPanel panel = new DigitalPanel())
			{
				// The maximum starts at 100; the indicator's 50 is lower, so the tracked maximum
				// stays at 100.
				CalculatedValueMax max = new CalculatedValueMax(gauge.MainIndicator, 100);
				panel.Value = max;

				gauge.MainIndicator.Value = 50.0;

				Assert.Equal(100.0, max.CurrentValue);
			}
		}
	}
}
