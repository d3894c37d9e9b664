/*
 * Enumerations for customization data: flag sets for the draggable ends of an indicator and for
 * target gauge kinds, plus plain value sets for orientation, palette mapping slots, resource kinds
 * and symmetric projection.
 */
using System;
using SysaVo.WinForms;

namespace DravoTec.WinForms.Gauge.Customization
{
    [Flags]
    public enum IndicatorSubHitTests
    {
        None = 0,
        IndicatorDraggableBottom = 1,
        IndicatorDraggableTop = 2,
        /// <summary>
        /// All combines both draggable flags, so its value is 3.
        /// </summary>
        All = IndicatorDraggableBottom | IndicatorDraggableTop
    }

    [AutoEnumValidate]
    public enum Orientation
    {
        /// <summary>
        /// Values start at 1, so a default-initialized Orientation (0) matches no member.
        /// </summary>
        Vertical = 1,
        Horizontal = 2
    }

    [AutoEnumParse]
    internal enum PaletteMappingTarget
    {
        /// <summary>
        /// NotDefined is -1, below the 0 to 20 range that the named mapping targets use.
        /// </summary>
        NotDefined = -1,
        Default = 0,
        OutsideBorder = 1,
        InsideBorder = 2,
        AlternateInsideBorder = 3,
        Indicator = 4,
        MajorTickmark = 5,
        MediumTickmark = 6,
        MinorTickmark = 7,
        Scale = 8,
        ScaleBorder = 9,
        StripBorder = 10,
        Label = 11,
        CapColor = 12,
        NumericalCharacter = 13,
        Cover = 14,
        Section1 = 15,
        Section2 = 16,
        Section3 = 17,
        AlternateSection1 = 18,
        AlternateSection2 = 19,
        AlternateSection3 = 20
    }

    internal enum ResourceSerializationType
    {
        Xml,
        Binary,
        None
    }

    internal enum ResourceType
    {
        PaletteColor,
        PaletteMapping,
        DigitalMapping,
        Svg
    }

    [Flags]
    public enum StyleTargetTypes
    {
        VerticalGauge = 1,
        HorizontalGauge = 2,
        DigitalPanel = 4,
        RadialGauge = 8,
        /// <summary>
        /// NotSpecified is the union of all four gauge flags, 1 + 2 + 4 + 8 = 15, so ANDing it with
        /// any single gauge flag gives a non-zero result.
        /// </summary>
        NotSpecified = VerticalGauge | HorizontalGauge | DigitalPanel | RadialGauge
    }

    internal enum SymmetricProjection
    {
        None,
        Vertical
    }

    [AutoEnumValidate]
    public enum SymmetricProjectionUsage
    {
        None,
        UseLeftToRenderRight,
        UseRightToRenderLeft
    }
}
