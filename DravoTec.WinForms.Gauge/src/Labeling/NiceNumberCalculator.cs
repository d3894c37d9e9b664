using System;

namespace DravoTec.WinForms.Gauge.Labeling
{
  /// <summary>
  /// Represents a nice number calculator.
  /// </summary>
  internal sealed class NiceNumberCalculator
  {
    /// <summary>
    /// Makes a nice number from a value.
    /// </summary>
    /// <param name="value">The value.</param>
    /// <param name="option">Tells the algorithm behaviour.</param>
    /// <returns>A nice number.</returns>
    public static double MakeNice(double value, NiceNumberCalculatorOption option)
    {
      return MakeNice(value, value, option);
    }

    /// <summary>
    /// Compares the absolute value of a value with the absolute value of a minimal value.
    /// </summary>
    /// <param name="value">The value.</param>
    /// <param name="minValue">The minimal value.</param>
    /// <param name="option">Tells the algorithm behavior.</param>
    /// <returns>0 if equal and equality is accepted, 1 if greater, -1 otherwise.</returns>
    private static int Compare(double value, double minValue, NiceNumberCalculatorOption option)
    {
      double minAbsoluteValue = Math.Abs(minValue);
      double absoluteValue = Math.Abs(value);

      if (option == NiceNumberCalculatorOption.AbsoluteGreaterOrEqualThanMinValue && absoluteValue == minAbsoluteValue)
        return 0;

      if (absoluteValue > minAbsoluteValue)
        return 1;

      return -1;
    }

    public static double MakeNice(double value, double minValue, NiceNumberCalculatorOption option)
    {
      // value and minValue must share the same side of zero, with value at least as far from zero
      // as minValue, or this throws.
      if ((value > 0.0d && value < minValue) || (value < 0.0d && value > minValue))
        throw new ArgumentException();

      // Handle the trivial case
      if (value == 0.0d)
      {
        // With a zero input, GreaterAndEqualThan keeps 0, and any other option returns 100 as the
        // default.
        if (option == NiceNumberCalculatorOption.AbsoluteGreaterOrEqualThanMinValue)
          return 0.0d;
        return 100.0d;
      }

      // We start by determining where the exponant is, before or after
      // the dot.
      int decimalsCount = ShareUtils.GetDecimalsCount(Math.Abs(value));

      string displayedString = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                               "{0}", Math.Abs(value));

      int firstDigit = 0;
      foreach (char digit in displayedString)
      {
        // The first digit that is neither zero nor the dot is used, so 0.0042 gives 4.
        if (digit != '0' && digit != '.')
        {
          firstDigit = Int32.Parse(Convert.ToString(digit, System.Globalization.CultureInfo.InvariantCulture));
          break;
        }
      }

      int decimalsCountToTake = decimalsCount < 0 ? decimalsCount + 1 : decimalsCount;
      // Example: with decimalsCountToTake equal to 3 and a first digit of 7, rest is 50 and
      // resultValue is 700.
      double rest = Math.Pow(10.0d, decimalsCountToTake - 2) * 5.0d;
      double resultValue = firstDigit * Math.Pow(10.0d, decimalsCountToTake - 1);

      // Half a step is added at most twice, so with those numbers the result can reach 750 or 800
      // to get past minValue.
      if (Compare(resultValue, minValue, option) < 0)
        resultValue += rest;
      if (Compare(resultValue, minValue, option) < 0)
        resultValue += rest;

      // The rounding works on magnitudes, and this line restores the sign of the input.
      return resultValue * Math.Sign(value);
    }
  }
}
