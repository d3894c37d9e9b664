using System;
using System.Globalization;
using System.Reflection;
using DravoTec.WinForms.Gauge;
using DravoTec.WinForms.Gauge.Customization;
using Xunit;

namespace DravoTec.WinForms.Gauge.Tests
{
	/// <summary>
	/// The value/coordinate mapping of the scales and the steps of their tickmarks and labels.
	/// The mapping and the nice-number rounding are internal, so they are called by reflection.
	/// </summary>
	public class ScaleTests
	{
		private const BindingFlags Internal = BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic;

		private static object Invoke(MethodInfo method, object target, params object[] args)
		{
			try
			{
				return method.Invoke(target, args);
			}
			catch (TargetInvocationException e)
			{
				throw e.InnerException;
			}
		}

		private static float GetCoordinate(Scale scale, double value)
		{
			return (float)Invoke(typeof(Scale).GetMethod("GetCoordinate", Internal), scale, value);
		}

		private static double GetValue(Scale scale, float coordinate)
		{
			return (double)Invoke(typeof(Scale).GetMethod("GetValue", Internal, null, new[] { typeof(float) }, null), scale, coordinate);
		}

		// A radial scale runs from 225 degrees over a sweep of -270 (clockwise) by default; values
		// beyond the scale are placed at its ends.
		[Theory]
		[InlineData(0, 225)]
		[InlineData(50, 90)]
		[InlineData(150, 315)]
		[InlineData(-20, 225)]
		public void RadialScale_MapsValuesToAnglesAlongTheSweep(double value, float angle)
		{
			using (RadialGauge gauge = new RadialGauge())
			{
				Assert.Equal(angle, GetCoordinate(gauge.GetMainScale(), value), 3);
			}
		}

		// An angle in the gap of the dial (between 315 and 225 through 270) snaps to the nearer end.
		[Theory]
		[InlineData(90, 50)]
		[InlineData(250, 0)]
		[InlineData(290, 100)]
		public void RadialScale_MapsAnglesBackToValues(float angle, double value)
		{
			using (RadialGauge gauge = new RadialGauge())
			{
				Assert.Equal(value, GetValue(gauge.GetMainScale(), angle), 3);
			}
		}

		// The border allows 330 through 0 to 210, as the semi-circular ones do (their images are
		// not here, so the shared data of the default border is changed for the test). A scale
		// that does not fit is laid against the allowable start when its sweep fits there, and
		// one starting inside runs to the edge its sweep points to.
		[Theory]
		[InlineData(270, 200, 10, 200)]
		[InlineData(340, 250, 340, 230)]
		public void RadialScale_OnABorderWithAllowableAngles_KeepsItsSweepInsideThem(float start, float sweep, float appliedStart, float appliedSweep)
		{
			using (RadialGauge gauge = new RadialGauge())
			{
				MetaDataRadialBorder border = (MetaDataRadialBorder)Invoke(typeof(RadialBorder).GetMethod("GetLibraryItem", Internal), gauge.Border);
				try
				{
					border.AdjustSymetricalAllowableAngles(210);
					RadialScale scale = (RadialScale)gauge.GetMainScale();
					scale.StartAngle = start;
					scale.SweepAngle = sweep;

					Assert.Equal(appliedStart, scale.AppliedStartAngle, 3);
					Assert.Equal(appliedSweep, scale.AppliedSweepAngle, 3);
				}
				finally
				{
					border.AllowableStartAngle = 360;
					border.AllowableSweepAngle = 0;
					border.IgnoreAllowableStartAndSweepAngle = true;
				}
			}
		}

		[Fact]
		public void LinearScale_MapsValuesInProportion_AndInvertedFromTheOtherEnd()
		{
			using (HorizontalGauge gauge = new HorizontalGauge())
			{
				LinearScale scale = gauge.MainScale;
				float length = GetCoordinate(scale, 100);

				Assert.Equal(0f, GetCoordinate(scale, 0));
				Assert.Equal(length / 4, GetCoordinate(scale, 25), 4);
				Assert.Equal(length, GetCoordinate(scale, 130));
				Assert.Equal(25, GetValue(scale, length / 4), 3);

				scale.Inverted = true;

				Assert.Equal(length * 3 / 4, GetCoordinate(scale, 25), 4);
				Assert.Equal(25, GetValue(scale, length * 3 / 4), 3);
			}
		}

		// The default radial scale has room for 11 major tickmarks. Steps that divide the range
		// evenly win over closer ones (0..7: 1, not 0.7); with a fixed number of decimals, steps
		// needing more are dropped, and when none is left the step is 1.
		[Theory]
		[InlineData(0, 100, -1, 10)]
		[InlineData(0, 7, -1, 1)]
		[InlineData(10, 10, -1, 0)]
		[InlineData(0, 1, 0, 1)]
		[InlineData(0, 0.03, 0, 1)]
		public void MajorAutoStep_IsANiceStepFittingTheRange(double min, double max, int decimals, double step)
		{
			using (RadialGauge gauge = new RadialGauge())
			{
				Scale scale = gauge.GetMainScale();
				scale.Min = min;
				scale.Max = max;
				scale.Tickmarks.Format.Decimals = decimals;

				Assert.Equal(step, scale.Tickmarks.ComputeOptimumMajorTickmarkStep(), 10);
			}
		}

		private static double MakeNice(double value, double minValue, string option)
		{
			Assembly gauge = typeof(BaseGauge).Assembly;
			Type calculator = gauge.GetType("DravoTec.WinForms.Gauge.Labeling.NiceNumberCalculator", true);
			Type optionType = gauge.GetType("DravoTec.WinForms.Gauge.Labeling.NiceNumberCalculatorOption", true);
			MethodInfo makeNice = calculator.GetMethod("MakeNice", new[] { typeof(double), typeof(double), optionType });
			return (double)Invoke(makeNice, null, value, minValue, Enum.Parse(optionType, option));
		}

		// The first digit is kept and half steps are added until the minimum is passed (or reached,
		// when equality is accepted); the sign is kept.
		[Theory]
		[InlineData(720, 720, "AbsoluteGreaterThanMinValue", 750)]
		[InlineData(750, 750, "AbsoluteGreaterThanMinValue", 800)]
		[InlineData(750, 750, "AbsoluteGreaterOrEqualThanMinValue", 750)]
		[InlineData(-720, -720, "AbsoluteGreaterThanMinValue", -750)]
		[InlineData(0, 0, "AbsoluteGreaterOrEqualThanMinValue", 0)]
		[InlineData(0, 0, "AbsoluteGreaterThanMinValue", 100)]
		public void NiceNumber_RoundsUpPastTheMinimum(double value, double minValue, string option, double nice)
		{
			Assert.Equal(nice, MakeNice(value, minValue, option), 10);
		}

		[Fact]
		public void NiceNumber_RejectsAValueCloserToZeroThanTheMinimum()
		{
			Assert.Throws<ArgumentException>(() => MakeNice(50, 100, "AbsoluteGreaterThanMinValue"));
		}

		// Auto decimals (the default) trim the trailing zeros, also before a percent sign.
		[Fact]
		public void PercentageFormat_WithAutoDecimals_TrimsTheZeros()
		{
			using (RadialGauge gauge = new RadialGauge())
			{
				ValueFormat format = gauge.GetMainScale().Tickmarks.Format;
				format.Culture = CultureInfo.InvariantCulture;
				format.FormatType = ValueFormatType.Percentage;

				Assert.Equal("12.5%", format.FormatValue(0.125));
			}
		}
	}
}
