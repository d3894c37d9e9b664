using System.ComponentModel;
using System;
using SysaVo.WinForms;

namespace DravoTec.WinForms.Gauge
{
    /// <summary>
    /// Indicates the type of icon/file export.
    /// </summary>
    [AutoEnumValidate]
    public enum FileFormat
    {
        /// <summary>
        /// XML based file format.
        /// </summary>
        Xml,
        /// <summary>
        /// Binary file format. This format is more compact than xml.
        /// </summary>
        Binary,
        /// <summary>
        /// Binary template file format.
        /// </summary>
        BinaryTemplate,
        /// <summary>
        /// XML based template file format.
        /// </summary>
        XmlTemplate
    };
        /// <summary>
        /// Indicates the size mode of the Icon.
        /// </summary>
        [AutoEnumValidate]
    public enum ImageSizeMode
    {
        /// <summary>
        /// Display the image with its actual size.
        /// In this mode, the ImageSize property is not taken into account when drawing
        /// the image, unless the parent image is resized.
        /// </summary>
        Normal,
        /// <summary>
        /// Stretch the image to fill the control.
        /// </summary>
        Stretch,
        /// <summary>
        /// Display the image using the size defined by the 
        /// <see cref="DravoTec.WinForms.Gauge.Icon.ImageSize">ImageSize</see> property.
        /// </summary>
        Custom
    }

    /// <summary>
    /// Indicates the fill strip type.
    /// </summary>
    [AutoEnumValidate]
    public enum StripFillType
    {
        /// <summary>
        /// Solid.
        /// </summary>
        Solid,
        /// <summary>
        /// Gradient.
        /// </summary>
        Gradient,
        /// <summary>
        /// Paint.
        /// </summary>
        Pattern
    }

    /// <summary>
    /// Specifies value formatting types. Custom value 
    /// formats allow displaying values that are calculated from other arguments such as 
    /// angles. 
    /// When the ValueFormatType is set to Custom, the ColorGauge 
    /// will obtain the value format by calling a proper 
    /// handler.  All the three gauge classes, i.e., 
    /// RadialGauge, HorizontalGauge, and VerticalGauge, expose the 
    /// ValueFormat event for that purpose.
    /// <p><b>Hint</b> ValueFormatType is an attribute that relates to the value format of colorgauge indicator. Please don't mistake
    /// it with <see cref="DravoTec.WinForms.Gauge.Numeric.NumericFormatType">DravoTec.WinForms.Gauge.Numeric.NumericFormatType</see> which describes how to draw the digits of <see cref="DravoTec.WinForms.Gauge.LedSegmented.LedSegmentedIndicator">LedSegmentedIndicator</see> and <see cref="DravoTec.WinForms.Gauge.Needle.NeedleIndicator">NeedleIndicator</see>.</p>
    /// </summary>
    [AutoEnumValidate]
    public enum ValueFormatType
    {
        /// <summary>
        /// Numerical format of the value. <p><b>Hint</b> To use a format with 0 decimals for values greater than 1, you can use "Numeric" value format with a "Precision" of -2, and a null "MinimumFractionDigits".</p>
        /// </summary>
        Numeric,
        /// <summary>
        /// Currency format. Precision specifies the number of 
        /// decimal places to be displayed. The actual currency
        /// symbol for display is specified by CurrencyCulture. 
        /// <font color="darkred"><b>*Warning*</b> On embedded systems that support currency, 
        /// such as Pocket PC systems, the Currency format may 
        /// only support the currency symbol PositiveSign and 
        /// NegativeSign properties of the CurrencyCulture.</font>
        /// </summary>
        Currency,
        /// <summary>
        /// Scientific format. Precision specifies the number of 
        /// integer digits to be displayed. 
        /// </summary>
        Scientific,
        /// <summary>
        /// Percentage format. 
        /// </summary>
        Percentage,
        /// <summary>
        /// Custom format. By this format, ColorGauge allows users to specify value 
        /// formats by raising an event at drawing time. For the 
        /// RadialGauge class, it is possible to use the "angular 
        /// value". Remember to handle the ValueFormat event to 
        /// set up the value format to be displayed. Finally, don't forget to deal with properly the <see cref="DravoTec.WinForms.Gauge.Numeric.NumericFormatType">NumericFormatType</see> value of the <see cref="DravoTec.WinForms.Gauge.LedSegmented.LedSegmentedFormat">LedSegmentedFormat</see> instance.
        /// </summary>
        Custom
    }

    /// <summary>
    /// Indicates the Gauge visualization type.
    /// </summary>
    [System.Reflection.ObfuscationAttribute(Exclude=true)]
    internal enum GaugeType
    {
        /// <summary>
        /// Not specified, invalid, type.
        /// </summary>
        NotSet,
        /// <summary>
        /// Indicates a circular gauge.
        /// </summary>
        RadialGauge,
        /// <summary>
        /// Indicates a horizontal gauge.
        /// </summary>
        HorizontalGauge,
        /// <summary>
        /// Indicates a vertical gauge.
        /// </summary>
        VerticalGauge,
        /// <summary>
        /// Indicates a digital panel.
        /// </summary>
        DigitalPanel
    }

    /// <summary>
    /// <p>Indicates wether the fill strip will show
    /// a particular part (Section) of a fill which 
    /// is defined by a starting value and an ending 
    /// value, or will show the whole fill/hope which
    /// is defined by parameters of the scale.</p>
    /// </summary>
    [AutoEnumValidate]
    public enum RangeType
    {
        /// <summary>
        /// <p>No section is used, this value is 
        /// equivalent for having its StartValue
        /// and its EndValue set to Double.Nan
        /// (which is the default value for 
        /// StartValue and EndValue). Another
        /// way of having the same behavior is
        /// to remove the fill strip instance
        /// from the filler.</p>
        /// </summary>
        None,
        /// <summary>
        /// <p>Indicates that the strip will 
        /// be a section of the gauge fill.</p>
        /// </summary>
        Section,
        /// <summary>
        /// <p>Indicates that the strip
        /// will have a fill attaining from
        /// wheere it starts to the end of 
        /// the gauge, depending of the type
        /// of the gauge (vertical, horizontal
        /// or radial).</p>
        /// </summary>
        Strip
    }


    /// <summary>
    /// Specifies the vertical position of a 
    /// rendering element.
    /// </summary>
    [AutoEnumValidate]
    public enum Position
    {
        /// <summary>
        /// The element is aligned vertically with 
        /// the top of the gauge.
        /// </summary>
        Top,
        /// <summary>
        /// The element is aligned vertically with 
        /// the bottom of the gauge.
        /// </summary>
        Bottom,
        /// <summary>
        /// The element is aligned vertically with 
        /// the center of the gauge.
        /// </summary>
        Center,
        /// <summary>
        /// The element horizontal position is 
        /// specified by the user, providing 
        /// a vertical offset from the gauge.
        /// </summary>
        Custom
    }

    /// <summary>
    /// Specifies the behavior of securation strategy
    /// when the re-evaluated final zero value of the
    /// scale is detected to be between
    /// the minimum and the maximum range on
    /// the scale.
    /// </summary>
    [AutoEnumValidate]
    public enum FillerOrigin
    {
        /// <summary>
        /// Securation will not take into
        /// account the value of the 
        /// FillStartValue property.
        /// </summary>
        OriginAtMin,
        /// <summary>
        /// Securation will use the value of
        /// the FillStartValue property. If
        /// the value of the FillStartValue
        /// is bigger than the re-evaluated
        /// EndValue or smaller than the 
        /// re-evaluated StartValue, the 
        /// securation strategy will slightly
        /// modify the StartValue
        /// of the fill to adapt it.
        /// </summary>
        CustomOrigin
    }

    /// <summary>
    /// Specifies an "effect" for the shadow of an indicator.
    /// </summary>
    [AutoEnumValidate]
    public enum ShadowEffect
    {
        /// <summary>
        /// No shadow.
        /// </summary>
        None,
        /// <summary>
        /// Plain color applied to a particular zone.
        /// </summary>
        Plain,
        /// <summary>
        /// Realistic shadows gradients with a translucent effect.
        /// </summary>
        Realistic
    };

    /// <summary>
    /// Specifies behavior of rich LedSegmentedIndicator 
    /// related to automatic font size calculation and 
    /// forced size.
    /// </summary>
    [AutoEnumValidate]
    public enum GaugeFontSize
    {
	/// <summary>
	/// Size is automatically calculated and 
	/// must be the smallest.
	/// </summary>
        Smallest = 1,
	/// <summary>
	/// Size is automatically calculated and 
	/// must be the smaller.
	/// </summary>
        Smaller  = 2,
	/// <summary>
	/// Size is automatically calculated and 
	/// must be medium.
	/// </summary>
        Medium   = 3,
	/// <summary>
	/// Size is automatically calculated and 
	/// must be the larger.
	/// </summary>
        Larger   = 4,
	/// <summary>
	/// Size is automatically calculated and 
	/// must be the largest.
	/// </summary>
        Largest  = 5,
	/// <summary>
	/// Size is fixed by FixedFontSize property.
	/// </summary>
        Fixed	 = -1
    }

    /// <summary>
    /// Specifies in which direction new values are added to the panel.
    /// </summary>
    [AutoEnumValidate]
    public enum LabelOrientation
    {
        /// <summary>
        /// Values are added horizontaly, to the right.
        /// </summary>
        Horizontal,
        /// <summary>
        /// Values are added radially, 
        /// CCW if PanelOrientation is Clockwise,
        /// CW if PanelOrientation is CounterClockwise.
        /// </summary>
        Tangent,
        /// <summary>
        /// Values are added radially, 
        /// CCW if PanelOrientation is CounterClockwise,
        /// CW if PanelOrientation is Clockwise.
        /// </summary>
        Perpendicular
    };

    /// <summary>
    /// Values start at 1, so default(LayoutTarget), which an unassigned field holds, is 0 and
    /// matches neither AnchorPoint nor Border.
    /// </summary>
    [AutoEnumValidate]
    public enum LayoutTarget
    {
        AnchorPoint = 1,
        Border = 2
    }

    /// <summary>
    /// Like LayoutTarget, this enum has no member for 0, so an unassigned Flipping value is neither
    /// NoFlip nor Flip.
    /// </summary>
    internal enum Flipping
    {
        NoFlip = 1,
        Flip = 2
    }

    /// <summary>
    /// Members are listed in the order they are reached. NeverInitialized is 0, so a fresh field
    /// starts there without an explicit assignment.
    /// </summary>
    internal enum InitializationStatus
    {
        NeverInitialized,
        Initializing,
        FullyInitialized
    }

    /// <summary>
    /// Clockwise is 0 and is the value of an unassigned field.
    /// </summary>
    internal enum RadialOrientation
    {
        Clockwise,
        CounterClockwise
    }
    /// <summary>
    /// ContinueDrawing is 0, so an unassigned status lets drawing go on.
    /// </summary>
    internal enum LicenseContinuationStatus 
    {
        ContinueDrawing,
        StopDrawing
    }

    /// <summary>
    /// None is 0, so an unassigned field means no interaction.
    /// </summary>
    internal enum IndicatorInteraction
    {
        None,
        Drag,
        Click
    }

    /// <summary>
    /// None is 0; Exporting and Importing are set only while a transfer is under way.
    /// </summary>
    internal enum SerializationStatus
    {
        None,
        Exporting,
        Importing
    }

    /// <summary>
    /// Each flag is a distinct power of two so flags can be combined. 8 is unused, so the free bits
    /// are 8 and 64 upward.
    /// </summary>
    [AutoEnumParse]
    [Flags]
    internal enum PerformanceSettings
    {
        /// <summary>
        /// None is 0, and Enum.HasFlag(None) returns true for every value. Test for None by
        /// equality, not with HasFlag.
        /// </summary>
        [EnumFlag(true)]
        None = 0,
        DoubleBuffer = 1,
        AppliedStartAndSweepAngle = 2,
        AppliedRadius = 4,
        BorderClipping = 16,
        OptimizedInvalidation = 32,
        /// <summary>
        /// All is the explicit union 1|2|4|16|32 = 55. A new flag is not part of All unless it is
        /// added to this expression.
        /// </summary>
        [EnumFlag(true)]
        All = AppliedRadius|AppliedStartAndSweepAngle|DoubleBuffer|BorderClipping|OptimizedInvalidation,
    }

    /// <summary>
    /// The numeric values carry the order of versions, so comparisons such as "at least SP2" work
    /// on these numbers. Inserting a member in the middle changes that order.
    /// </summary>
    [System.Reflection.ObfuscationAttribute(Exclude=true)]
    internal enum SchemaVersion
    {
        NoSpecified				= 0,
        InitialVersion			= 1,
        SP1					= 2,
        SP2					= 3,
        SP3					= 4,
        SP4					= 5,
        Release20				= 6,
        DPSP1					= 7,
        Release20Winforms		= 8,
        /// <summary>
        /// Lastest repeats the value 8 of Release20Winforms. Enum.ToString on 8 may return either
        /// name. A member added above 8 leaves Lastest at 8 unless this line is changed too.
        /// </summary>
        Lastest					= 8,
    }

    /// <summary>
    /// DotNotSaveIfDefault is 0, so an unassigned option skips values equal to their default.
    /// </summary>
    internal enum StyleSerializationOption
    {
        DotNotSaveIfDefault = 0,
        AlwaysSave = 1,
    }

    /// <summary>
    /// Values are implicit: Major 0, Medium 1, Minor 2. Inserting a member changes the numbers of
    /// the members after it.
    /// </summary>
    [AutoEnumConvert]
    internal enum TickmarkType
    {
        Major,
        Medium,
        Minor
    }

    /// <summary>
    /// Values are implicit, 0 through 11. Adding a member anywhere but the end renumbers every
    /// member that follows it.
    /// </summary>
    [AutoEnumConvert]
    internal enum TimerType
    {
        Drawing,
        PreProcessingBeforeDrawing,
        DrawingSvgOnly,
        DrawingShadowOnly,
        DrawingGdiOnly,
        Updating,
        LoadSvg,
        LoadPalette,
        UpdateShadow,
        License,
        DecryptionLicense,
        HitTesting
    }
}
