namespace DravoTec.WinForms.Gauge.Labeling {
  using System;
  using System.Collections;
  using DravoTec.WinForms.Gauge;
  using DravoTec.WinForms.Gauge.Primitives;

  // This class returns a nice and rouded step which fits to the interval range of the
  // scale/tickmarks "m_interval" (major or minor) and it's dimensions.
  internal class MajorAutoStepCalculator {

    // "BaseSection" is used to extract additional information like label format and the auto step configuration
    private readonly BaseSection m_baseSection;
    // "Interval" Scale- or Tickmarks
    private readonly IInterval m_interval;

    private MajorAutoStepCalculator.CalculatorResults m_results;

    public MajorAutoStepCalculator(BaseSection baseSection)
      : this(baseSection, null) {
    }

    public MajorAutoStepCalculator(BaseSection baseSection, IInterval interval) {
      this.m_baseSection = baseSection;
      // Without an explicit interval, the section's own min and max are used.
      this.m_interval = (interval == null ? baseSection : interval);
    }

    public bool AreBestAndBiggerStepToBestEqual {
      get {
        return GetResults().AreBestAndBiggerStepToBestEqual;
      }
    }

    /// <summary>
    /// The results are computed on the first call and then reused, so changes to the section or its
    /// auto step configuration after that call are not picked up by this instance.
    /// </summary>
    private MajorAutoStepCalculator.CalculatorResults GetResults() {
      if (this.m_results == null) {
        m_results = MajorAutoStepCalculator.Compute(this);
      }

      return m_results;
    }

    public double GetStep(MajorAutoStepComputationMode mode) {
      return this.GetResults().GetStep(mode);
    }

    public bool IsStepRemainderAwayFromZero(MajorAutoStepComputationMode mode) {
      return this.GetResults().IsRemainderAwayFromZero(mode);
    }

    #region Algorithm

    // Computes a list of possible steps (based on table of s_roundStepFactors) running
    // between Min and Max of a scale and computes the remainder of (Max-Min) / Step. These two values
    // are coted and compared with other candidates. The best one is chosen as the final nice step.
    // Steps with a remainder away from zero are sorted behind the steps without remainder.
    private static CalculatorResults Compute(MajorAutoStepCalculator calculator) {
      CachedCalculatorValues cachedValues = new CachedCalculatorValues(calculator);
      BaseSection baseSection = calculator.m_baseSection;

      // A zero-length interval yields a step of 0 in every mode.
      if (cachedValues.IntervalLength == 0) {
        return CalculatorResults.CreateResults(0);
      }

      // Compute possible steps and add them to the list of possible steps
      ArrayList steps = new ArrayList();
      foreach (double f in s_roundStepFactors) {
        double stepFactor = (double)f;
        steps.Add(new PossibleRoundedStep(stepFactor, cachedValues));
      }

      ArrayList possibleSteps = new ArrayList();

      foreach (PossibleRoundedStep step in steps) {
        // Candidates with a zero step are never offered.
        if (step.Step != 0) {
          if (baseSection.Tickmarks.Format.FormatType != ValueFormatType.Custom && baseSection.Tickmarks.Format.Decimals >= 0) {
            // Do some additional checks to make sure the text doesn't overlap and the ticks are matching the text size

            // Decimal check:
            // If the step needs more decimals than the current decimal count setting, the labels would not show
            // the step correctly, so this step is removed.
            int optimalSpacingDecimalCount = ShareUtils.GetDecimalsCount(step.Step);
            // This filter is applied only for non-custom formats with a non-negative decimal
            // setting. A negative count is treated as the number of decimals the step needs.
            if (optimalSpacingDecimalCount < 0 && Math.Abs(optimalSpacingDecimalCount) > baseSection.Tickmarks.Format.Decimals) {
              continue;
            }
          }

          possibleSteps.Add(step);
        }
      }

      possibleSteps.Sort(new BestToWorstComparer());

      // When every candidate is filtered out, a fixed step of 1 is returned.
      if (possibleSteps.Count == 0) {
        return CalculatorResults.CreateResults(1);
      }

      int nicestHarcodedStepIndex = 0;            // Step with no remainder problem
      int firstStepAvailableAfterPossibleStep = -1;  // Already existing step after the best (e.g. if 20 is best step, a 35 step is a hardcoded step coming after).

      // With one candidate, best and bigger step are the same entry.
      if (possibleSteps.Count == 1) {
        firstStepAvailableAfterPossibleStep = 0;
      } else {
        PossibleRoundedStep best = (PossibleRoundedStep)possibleSteps[0];
        int biggerStepToBestCandidateIndex = 1;// Pointer to the first biggerStepCandidate

        // The range is truncated to an integer before the label count is checked.
        int calcTotal = (int)(calculator.m_interval.MaxValue - calculator.m_interval.MinValue);

        // If a step is too low (existing steps step is 1, but needed step is 2) the existing step is taking too much labels
        // and the tickmarks will overlap
        if (best.Step == 1) {
          // Control the amount of labels used in case they taking too much and overlap
          while ((calcTotal / best.Step) > calculator.m_baseSection.RelatedScale.AutoStepConfiguration.MaximumMajorTickmarkCount) {
            best = (PossibleRoundedStep)possibleSteps[biggerStepToBestCandidateIndex];
            nicestHarcodedStepIndex = biggerStepToBestCandidateIndex;
            biggerStepToBestCandidateIndex++;
          }
        }

        // The search for a bigger step starts just after the current best. It takes the first
        // candidate that is larger and has the same remainder state, which is not necessarily the
        // next larger factor.
        for (int biggerStepCandidateIndex = biggerStepToBestCandidateIndex; biggerStepCandidateIndex < possibleSteps.Count; biggerStepCandidateIndex++) {
          PossibleRoundedStep biggerStepCandidate = (PossibleRoundedStep)possibleSteps[biggerStepCandidateIndex];

          // Take the first candidate with the same remainder state as the best step and a bigger step.
          if (best.IsRemainderAwayFromZero == biggerStepCandidate.IsRemainderAwayFromZero
            && biggerStepCandidate.Step > best.Step) {

            firstStepAvailableAfterPossibleStep = biggerStepCandidateIndex;

            break;
          }
        }

        // When no such candidate exists, the bigger step is the best step itself, so
        // AreBestAndBiggerStepToBestEqual reports true.
        if (firstStepAvailableAfterPossibleStep < 0) {

          // set index to the nicestHarcodedStep where no problem with remainder exists
          firstStepAvailableAfterPossibleStep = nicestHarcodedStepIndex;
        }
      }

      return CalculatorResults.CreateResults((PossibleRoundedStep)possibleSteps[nicestHarcodedStepIndex], (PossibleRoundedStep)possibleSteps[firstStepAvailableAfterPossibleStep]);
    }

    // This table lists possible step steppings. Additional values between 10 and 100 were put in the list to make sure that a nice step is
    // always found, especially when the optimum step is bigger then 100 - then decimalCount is positive and we need some more step factors
    private static readonly double[] s_roundStepFactors =
      new double[] { 0.5, 1, 2, 2.5, 3, 3.5, 4, 4.5, 5, 5.5, 6, 6.5, 7, 7.5, 8, 8.5, 9, 9.5, 10, 12.5, 15, 17.5, 20, 25, 50, 75, 100 };

    #region Nested Classes

    // Function wrapper for the different types of results:
    private abstract class CalculatorResults {
      protected CalculatorResults() {
      }

      #region Function Wrapper Methods

      public abstract double GetStep(MajorAutoStepComputationMode mode);

      public abstract bool AreBestAndBiggerStepToBestEqual {
        get;
      }

      public abstract bool IsRemainderAwayFromZero(MajorAutoStepComputationMode mode);

      #endregion

      #region Create Result Helper Methods

      public static CalculatorResults CreateResults(double step) {
        return new HardCodedCalculatorResults(step);
      }

      public static CalculatorResults CreateResults(PossibleRoundedStep bestStep) {
        return new RoundedStepCalculatorResults(bestStep);
      }

      public static CalculatorResults CreateResults(PossibleRoundedStep bestStep, PossibleRoundedStep biggerStepToBest) {
        return new RoundedStepCalculatorResults(bestStep, biggerStepToBest);
      }
      #endregion

      #region Result Types
      private class RoundedStepCalculatorResults : CalculatorResults {
        private readonly PossibleRoundedStep m_bestStep;
        private readonly PossibleRoundedStep m_biggerStepToBest;

        public RoundedStepCalculatorResults(PossibleRoundedStep bestStep)
          : this(bestStep, bestStep) {
        }

        public RoundedStepCalculatorResults(PossibleRoundedStep bestStep, PossibleRoundedStep biggerStepToBest) {
          this.m_biggerStepToBest = biggerStepToBest;
          this.m_bestStep = bestStep;
        }

        public override bool AreBestAndBiggerStepToBestEqual {
          get {
            return m_bestStep.Step == m_biggerStepToBest.Step;
          }
        }

        #region Result Methods

        /// <summary>
        /// Every mode other than BestStep returns the bigger step.
        /// </summary>
        private PossibleRoundedStep GetRoundedStep(MajorAutoStepComputationMode mode) {
          if (mode == MajorAutoStepComputationMode.BestStep) {
            return this.m_bestStep;
          }

          return this.m_biggerStepToBest;
        }

        public override double GetStep(MajorAutoStepComputationMode mode) {
          return GetRoundedStep(mode).Step;
        }

        public override bool IsRemainderAwayFromZero(MajorAutoStepComputationMode mode) {
          return GetRoundedStep(mode).IsRemainderAwayFromZero;
        }

        #endregion
      }

      private class HardCodedCalculatorResults : CalculatorResults {
        private readonly double m_step;

        public HardCodedCalculatorResults(double step) {
          this.m_step = step;
        }

        /// <summary>
        /// A fixed step has no alternative, so both modes return the same value and no remainder is
        /// reported.
        /// </summary>
        public override bool AreBestAndBiggerStepToBestEqual {
          get {
            return true;
          }
        }

        #region Result Methods

        public override double GetStep(MajorAutoStepComputationMode mode) {
          return m_step;
        }

        public override bool IsRemainderAwayFromZero(MajorAutoStepComputationMode mode) {
          return false;
        }
        #endregion
      }

      #endregion

    }

    private sealed class CachedCalculatorValues {
      private readonly double m_optimumStep;
      private readonly int m_optimumStepCount;
      private readonly int m_decimalCount;
      private readonly double m_intervalLength;

      public CachedCalculatorValues(MajorAutoStepCalculator calculator) {
        IInterval interval = calculator.m_interval;
        IAutoStepConfiguration autoStepConfiguration = calculator.m_baseSection.RelatedScale.AutoStepConfiguration;

        m_intervalLength = interval.MaxValue - interval.MinValue;
        // The major tickmark count is scaled by the share of the physical range that is available,
        // and the cast truncates the result. For example, 300 available of 600 with at most 10
        // major tickmarks gives 5.
        m_optimumStepCount = (int)((autoStepConfiguration.AvailablePhysicalRange * autoStepConfiguration.MaximumMajorTickmarkCount / autoStepConfiguration.MaxiumPhysicalRange));

        // Two values are needed at least to compute the step. Apply also a fallback because we might divide by zero later on
        m_optimumStepCount = Math.Max(2, this.m_optimumStepCount);

        // With 5 tickmarks there are 4 gaps, so an interval from 0 to 100 gives an optimum step of
        // 25. The lower bound of 2 above keeps this divisor at 1 or more.
        m_optimumStep = this.m_intervalLength / (this.m_optimumStepCount - 1);
        m_decimalCount = ShareUtils.GetDecimalsCount(this.m_optimumStep);
      }

      private void CalculateValuesBasedOnFixedFontSize(MajorAutoStepCalculator calculator) {
      }

      public double OptimumStep {
        get {
          return this.m_optimumStep;
        }
      }

      public int OptimumStepCount {
        get {
          return this.m_optimumStepCount;
        }
      }

      public int OptimumStepDecimalCount {
        get {
          return m_decimalCount;
        }
      }

      public double IntervalLength {
        get {
          return m_intervalLength;
        }
      }
    }

    private sealed class BestToWorstComparer : IComparer {
      int IComparer.Compare(object x, object y) {
        PossibleRoundedStep filteredValue1 = (PossibleRoundedStep)x;
        PossibleRoundedStep filteredValue2 = (PossibleRoundedStep)y;

        // Steps that divide the interval evenly always sort before those that do not, and cost
        // only orders steps within each group. ArrayList.Sort is not stable, so steps with equal
        // cost may come out in either order.
        if (filteredValue1.IsRemainderAwayFromZero && !filteredValue2.IsRemainderAwayFromZero) {
          // Push candidates with remainder problems to the end of the sorted array list to prevent it from being the first item
          return 1;
        } else if (!filteredValue1.IsRemainderAwayFromZero && filteredValue2.IsRemainderAwayFromZero) {
          return -1;
        } else {
          return filteredValue1.Cost.CompareTo(filteredValue2.Cost);
        }
      }
    }

    private sealed class PossibleRoundedStep {
      private const double c_costWhenStepBelowOptimumStepInPercent = 2.5;
      private const double c_costWhenStepAboveOptimumStepInPercent = 1;
      private const double c_costWhenStepIsNotNiceNumber = 20;

      private readonly double m_roundedStepFactor;
      private readonly double m_step;

      private readonly double m_cost;
      private readonly bool m_remainderAwayFromZero;

      /// <summary>
      /// Generates the possible steps. Rounds to nearest number in a fashion that's pleasing to the eye with very small spacing irregularities.
      /// </summary>    
      public PossibleRoundedStep(double roundStepFactor, CachedCalculatorValues cachedValues) {
        m_roundedStepFactor = roundStepFactor;

        if (cachedValues.OptimumStepDecimalCount < 0) {
          // The power of ten is chosen from the optimum step's decimal count. For a count of 2 the
          // base is 10, so factor 2.5 gives a step of 25. For a count of -1 the base is 0.1, so
          // factor 5 gives 0.5.
          m_step = Math.Pow(10.0, cachedValues.OptimumStepDecimalCount);
        } else {
          m_step = Math.Pow(10.0, cachedValues.OptimumStepDecimalCount - 1);
        }

        m_step = this.m_step * m_roundedStepFactor;

        // IEEERemainder(100, 25) is 0, while IEEERemainder(100, 30) is 10. Only an exact zero
        // counts as dividing the interval evenly.
        double remainder = Math.IEEERemainder(cachedValues.IntervalLength, m_step);

        // Compute Cost to be able to rank the candidates to find the best one
        // especially we want to avoid using a step with a remainder away from zero.
        m_cost = Math.Abs(this.m_step - cachedValues.OptimumStep) / cachedValues.OptimumStep;

        // Prefer a bigger step than the optimum step before a smaller one.
        if (this.m_step < cachedValues.OptimumStep) {
          m_cost *= c_costWhenStepBelowOptimumStepInPercent;

        } else {
          m_cost *= c_costWhenStepAboveOptimumStepInPercent;
        }

        // Check if there is a remainder (minimum and maximum are not divideable by the step) while computing the steps.
        // If there is a remainder (minimum and maximum are not divideable by the step), the minimum and maximum line will not cut nice,
        // because the last step is only partial. Keep track of remainders and remember the result in the flag, so we avoid
        // showing scales with remainder problems between min and max as much as possible. This causes some inflexibility,
        // but on the other hand it creates a corporate look.
        if (remainder == 0) {
          m_remainderAwayFromZero = false;
        } else {
          m_remainderAwayFromZero = true;
        }
      }

      public double StepFactor {
        get {
          return this.m_roundedStepFactor;
        }
      }

      public double Step {
        get {
          return this.m_step;
        }
      }

      public double Cost {
        get {
          return this.m_cost;
        }
      }

      public bool IsRemainderAwayFromZero {
        get {
          return this.m_remainderAwayFromZero;
        }
      }

      /// <summary>
      /// Equality and the hash code depend only on the factor, not on the computed step or cost.
      /// </summary>
      public override bool Equals(object obj) {
        if (!(obj is PossibleRoundedStep)) {
          return false;
        }

        PossibleRoundedStep other = (PossibleRoundedStep)obj;
        return other.StepFactor == this.StepFactor;
      }

      public override int GetHashCode() {
        return this.StepFactor.GetHashCode();
      }

      public override string ToString() {
        return string.Format("Cost: {0} - Remainder: {1} - Step: {2:f10} - Factor: {3}", this.m_cost, this.m_remainderAwayFromZero, this.Step, this.StepFactor);
      }
    }
    #endregion

    #endregion
  }
}
