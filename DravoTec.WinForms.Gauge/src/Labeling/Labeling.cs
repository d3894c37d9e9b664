/*
 * Labeling contracts: inputs for auto-step tuning, containers of labeled elements, tickmark
 * registration, and flags recording which classes of tickmark label collide.
 */
using System;

namespace DravoTec.WinForms.Gauge.Labeling
{
    internal enum AutoScaleCalculatorResult
    {
        IntervalNotChanged,
        IntervalChanged
    }

    internal interface IAutoStepConfiguration
    {
        float AvailablePhysicalRange { get; }
        float MaximumPhysicalRangeWhenMediumTickmarksDisappear { get; }
        float MaxiumPhysicalRange { get; }
        int MaximumMajorTickmarkCount { get; }
    }

    internal interface ILabeledElementContainer
    {
        Primitives.ILabeledElement LabeledElement { get; }
        float HorizontalOffset { get; }
    }

    internal interface ITickmarkHash
    {
        void AddRequiredTickmark(TickmarkDent tickmark);
        void AddTickmark(TickmarkDent tickmark);
    }

    [Flags]
    internal enum LabelCollidingStatus
    {
        /// <summary>
        /// Each colliding pair has its own bit, so several collisions combine; for example,
        /// MajorWithMedium | MinorWithMinor is 2 + 32 = 34.
        /// </summary>
        NoColliding = 0,
        MajorWithMajor = 1,
        MajorWithMedium = 2,
        MajorWithMinor = 4,
        MediumWithMedium = 8,
        MediumWithMinor = 16,
        MinorWithMinor = 32
    }

    internal enum MajorAutoStepComputationMode
    {
        BestStep,
        BiggerStepToBest
    }

    internal enum NiceNumberCalculatorOption
    {
        AbsoluteGreaterOrEqualThanMinValue,
        AbsoluteGreaterThanMinValue
    }
}
