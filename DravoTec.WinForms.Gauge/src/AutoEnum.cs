/*
 * Declares three attributes with no members that can only be placed on enum types, and a static
 * helper class, AutoEnum, that turns enum values into names, checks them, and parses them from
 * text. Every member is written out by hand in switch statements. The range checks compare against
 * the first and last named member. ContentAlignment is checked member by member because its values
 * are bit flags. Failures come out as exceptions: InvalidEnumArgumentException for bad enum values
 * and FormatException for text that cannot be parsed. The methods keep no state and can be called
 * in any order.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;


namespace DravoTec.WinForms.Gauge
{
  /// <summary>
  /// Marker attributes with no members, only able to be placed on enum types.
  /// </summary>
  [AttributeUsage(AttributeTargets.Enum)]
  internal class AutoEnumValidateAttribute : Attribute { }

  /// <summary>
  /// Like the validate marker, it declares nothing, so placing it on an enum records only that the
  /// enum carries it.
  /// </summary>
  [AttributeUsage(AttributeTargets.Enum)]
  internal class AutoEnumParseAttribute : Attribute { }

  /// <summary>
  /// AttributeTargets.Enum makes the compiler reject this attribute on a class, field or method.
  /// </summary>
  [AttributeUsage(AttributeTargets.Enum)]
  internal class AutoEnumConvertAttribute : Attribute { }

  /// <summary>
  /// Hand-written name lookups, range checks and case-insensitive parsers for enums used by the
  /// gauge settings.
  /// </summary>
  internal class AutoEnum
  {
    #region Enum string methods
    /// <summary>
    /// Each GetName method returns the member name as written; unnamed numeric values, including
    /// flag combinations, throw InvalidEnumArgumentException.
    /// </summary>
    static public string GetNameTickmarkType(TickmarkType value)
    {
      // Only the three named members return a name; a cast such as (TickmarkType)99 reaches the
      // default case and throws.
      switch (value)
      {
        case TickmarkType.Major: return "Major";
        case TickmarkType.Medium: return "Medium";
        case TickmarkType.Minor: return "Minor";
        default: throw new InvalidEnumArgumentException();
      }
    }

    /// <summary>
    /// Only Brush and Pen are handled, so any other numeric value throws.
    /// </summary>
    static public string GetNameCounterType(CounterType value)
    {
      switch (value)
      {
        case CounterType.Brush: return "Brush";
        case CounterType.Pen: return "Pen";
        default: throw new InvalidEnumArgumentException();
      }
    }

    /// <summary>
    /// There are twelve cases, and each returned string spells its member's name exactly, so the
    /// result can be fed back into a name-based lookup for the same enum.
    /// </summary>
    static public string GetNameTimerType(TimerType value)
    {
      switch (value)
      {
        case TimerType.Drawing: return "Drawing";
        case TimerType.PreProcessingBeforeDrawing: return "PreProcessingBeforeDrawing";
        case TimerType.DrawingSvgOnly: return "DrawingSvgOnly";
        case TimerType.DrawingShadowOnly: return "DrawingShadowOnly";
        case TimerType.DrawingGdiOnly: return "DrawingGdiOnly";
        case TimerType.Updating: return "Updating";
        case TimerType.LoadSvg: return "LoadSvg";
        case TimerType.LoadPalette: return "LoadPalette";
        case TimerType.UpdateShadow: return "UpdateShadow";
        case TimerType.License: return "License";
        case TimerType.DecryptionLicense: return "DecryptionLicense";
        case TimerType.HitTesting: return "HitTesting";
        default: throw new InvalidEnumArgumentException();
      }
    }

    /// <summary>
    /// Every member is listed on its own, so adding a ProcessingPass member needs a matching case
    /// here or its name lookup throws.
    /// </summary>
    static public string GetNameProcessingPass(DravoTec.WinForms.Gauge.Tree.ProcessingPass value)
    {
      switch (value)
      {
        case Tree.ProcessingPass.AlwaysProcessed: return "AlwaysProcessed";
        case Tree.ProcessingPass.Default: return "Default";
        case Tree.ProcessingPass.AboveScale: return "AboveScale";
        case Tree.ProcessingPass.Tickmarks: return "Tickmarks";
        case Tree.ProcessingPass.AboveTickmarks: return "AboveTickmarks";
        case Tree.ProcessingPass.AboveIndicatorsAndTickmarks: return "AboveIndicatorsAndTickmarks";
        // The fully qualified label names the same enum as the shorter Tree. prefix on the other
        // cases.
        case DravoTec.WinForms.Gauge.Tree.ProcessingPass.AboveIndicatorsAndTickmarksAndCap: return "AboveIndicatorsAndTickmarksAndCap";
        case Tree.ProcessingPass.Glare: return "Glare";
        case Tree.ProcessingPass.OutsideFrame: return "OutsideFrame";
        default: throw new InvalidEnumArgumentException();
      }
    }

    /// <summary>
    /// A value outside Near, Center and Far, for example (StringAlignment)5, has no case and
    /// throws.
    /// </summary>
    static public string GetNameStringAlignment(System.Drawing.StringAlignment value)
    {
      switch (value)
      {
        case System.Drawing.StringAlignment.Near: return "Near";
        case System.Drawing.StringAlignment.Center: return "Center";
        case System.Drawing.StringAlignment.Far: return "Far";
        default: throw new InvalidEnumArgumentException();
      }
    }

    /// <summary>
    /// A combined flag value such as TopLeft | TopCenter (3) matches no case and throws, even
    /// though each part has a name.
    /// </summary>
    static public string GetNameContentAlignment(System.Drawing.ContentAlignment value)
    {
      switch (value)
      {
        case System.Drawing.ContentAlignment.TopLeft: return "TopLeft";
        case System.Drawing.ContentAlignment.TopCenter: return "TopCenter";
        case System.Drawing.ContentAlignment.TopRight: return "TopRight";
        case System.Drawing.ContentAlignment.MiddleLeft: return "MiddleLeft";
        case System.Drawing.ContentAlignment.MiddleCenter: return "MiddleCenter";
        case System.Drawing.ContentAlignment.MiddleRight: return "MiddleRight";
        case System.Drawing.ContentAlignment.BottomLeft: return "BottomLeft";
        case System.Drawing.ContentAlignment.BottomCenter: return "BottomCenter";
        case System.Drawing.ContentAlignment.BottomRight: return "BottomRight";
        default: throw new InvalidEnumArgumentException();
      }
    }
    #endregion

    #region Enum valid methods
    /// <summary>
    /// Each Validate method checks an inclusive range between the first and last named member, so
    /// it relies on the members being contiguous integers in declared order; a member outside that
    /// range, or a gap inside it, would be judged wrongly.
    /// </summary>
    static public void ValidateSymmetricProjectionUsage(Customization.SymmetricProjectionUsage value)
    {
      // For example, None is 0 and UseRightToRenderLeft is 2, so -1 and 3 throw and 0 through 2
      // pass.
      if (value < Customization.SymmetricProjectionUsage.None || value > Customization.SymmetricProjectionUsage.UseRightToRenderLeft)
      {
        // The numeric value goes into the message because an invalid value has no name to show.
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for SymmetricProjectionUsage is not valid.");
      }
    }

    static public void ValidateOrientation(Customization.Orientation value)
    {
      // The check depends on Vertical being numerically below Horizontal; if that order were
      // reversed, no value could pass.
      if (value < Customization.Orientation.Vertical || value > Customization.Orientation.Horizontal)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for Orientation is not valid.");
      }
    }

    /// <summary>
    /// Fixed must be the lowest member and Largest the highest, so a size added after Largest fails
    /// until this bound moves.
    /// </summary>
    static public void ValidateGaugeFontSize(GaugeFontSize value)
    {
      if (value < GaugeFontSize.Fixed || value > GaugeFontSize.Largest)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for GaugeFontSize is not valid.");
      }
    }

    static public void ValidateImageSizeMode(ImageSizeMode value)
    {
      // Custom is the upper bound, so any member declared after it is rejected even though it is
      // named.
      if (value < ImageSizeMode.Normal || value > ImageSizeMode.Custom)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for ImageSizeMode is not valid.");
      }
    }

    static public void ValidateStripFillType(StripFillType value)
    {
      // A value is accepted only if it lies between Solid and Pattern inclusive, so both ends must
      // stay the first and last members.
      if (value < StripFillType.Solid || value > StripFillType.Pattern)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for StripFillType is not valid.");
      }
    }

    static public void ValidateValueFormatType(ValueFormatType value)
    {
      // The comparisons are made on the underlying numbers, so a numeric value in range passes
      // whether or not a member carries that number.
      if (value < ValueFormatType.Numeric || value > ValueFormatType.Custom)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for ValueFormatType is not valid.");
      }
    }

    static public void ValidateFileFormat(FileFormat value)
    {
      // XmlTemplate closes the range, so a format added after it is rejected until this bound is
      // updated.
      if (value < FileFormat.Xml || value > FileFormat.XmlTemplate)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for FileFormat is not valid.");
      }
    }

    static public void ValidatePosition(Position value)
    {
      // Top opens the range and Custom closes it; a member added before Top or after Custom would
      // be rejected.
      if (value < Position.Top || value > Position.Custom)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for Position is not valid.");
      }
    }

    static public void ValidateShadowEffect(ShadowEffect value)
    {
      // A value equal to None or Realistic passes, because both comparisons are strict.
      if (value < ShadowEffect.None || value > ShadowEffect.Realistic)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for ShadowEffect is not valid.");
      }
    }

    static public void ValidateRangeType(RangeType value)
    {
      // Strip is the upper bound, so RangeType members must end with Strip for this check to
      // accept all of them.
      if (value < RangeType.None || value > RangeType.Strip)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for RangeType is not valid.");
      }
    }

    static public void ValidateLabelOrientation(LabelOrientation value)
    {
      // Perpendicular must stay the last member, or a label orientation declared after it would
      // throw.
      if (value < LabelOrientation.Horizontal || value > LabelOrientation.Perpendicular)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for LabelOrientation is not valid.");
      }
    }

    static public void ValidateFillerOrigin(FillerOrigin value)
    {
      // OriginAtMin and CustomOrigin bound the range; this check accepts a value between them only
      // because the members are assumed to have no gaps.
      if (value < FillerOrigin.OriginAtMin || value > FillerOrigin.CustomOrigin)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for FillerOrigin is not valid.");
      }
    }

    static public void ValidateLayoutTarget(LayoutTarget value)
    {
      // AnchorPoint and Border are the end points, so a target placed outside them in the enum
      // would be rejected.
      if (value < LayoutTarget.AnchorPoint || value > LayoutTarget.Border)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for LayoutTarget is not valid.");
      }
    }

    /// <summary>
    /// Near, Center and Far are 0, 1 and 2, so a plain range check fits this enum.
    /// </summary>
    static public void ValidateStringAlignment(System.Drawing.StringAlignment value)
    {
      // A value such as (StringAlignment)3 is above Far and throws with 3 in the message.
      if (value < System.Drawing.StringAlignment.Near || value > System.Drawing.StringAlignment.Far)
      {
        throw new InvalidEnumArgumentException("The value (" + (int)value + ") for StringAlignment is not valid.");
      }
    }

    /// <summary>
    /// ContentAlignment members are single bit flags (TopLeft 1, TopCenter 2, up to BottomRight
    /// 1024), so a range check would accept values such as 3; only exact members pass here.
    /// </summary>
    static public void ValidateContentAlignment(System.Drawing.ContentAlignment value)
    {
      // The nine stacked labels share one return, so each exact member exits without throwing.
      switch (value)
      {
        case System.Drawing.ContentAlignment.TopLeft:
        case System.Drawing.ContentAlignment.TopCenter:
        case System.Drawing.ContentAlignment.TopRight:
        case System.Drawing.ContentAlignment.MiddleLeft:
        case System.Drawing.ContentAlignment.MiddleCenter:
        case System.Drawing.ContentAlignment.MiddleRight:
        case System.Drawing.ContentAlignment.BottomLeft:
        case System.Drawing.ContentAlignment.BottomCenter:
        case System.Drawing.ContentAlignment.BottomRight:
          return;
        default:
          // For the combined value 3, this message reads "The value (3) for ContentAlignment is
          // not valid."
          throw new InvalidEnumArgumentException("The value (" + (int)value + ") for ContentAlignment is not valid.");
      }
    }
    #endregion

    #region Enum parse methods
    /// <summary>
    /// Parsing ignores case and surrounding whitespace, so " OutsideBorder " and "outsideborder"
    /// both match. A null value throws NullReferenceException, and an unknown or empty string
    /// throws FormatException with the text as given.
    /// </summary>
    static public Customization.PaletteMappingTarget ConvertToPaletteMappingTarget(string value)
    {
      // ToLowerInvariant keeps the lowered text equal to the lowercase case labels under every
      // culture.
      switch (value.ToLowerInvariant().Trim())
      {
        case "default": return Customization.PaletteMappingTarget.Default;
        case "outsideborder": return Customization.PaletteMappingTarget.OutsideBorder;
        case "insideborder": return Customization.PaletteMappingTarget.InsideBorder;
        case "alternateinsideborder": return Customization.PaletteMappingTarget.AlternateInsideBorder;
        case "indicator": return Customization.PaletteMappingTarget.Indicator;
        case "majortickmark": return Customization.PaletteMappingTarget.MajorTickmark;
        case "mediumtickmark": return Customization.PaletteMappingTarget.MediumTickmark;
        case "minortickmark": return Customization.PaletteMappingTarget.MinorTickmark;
        case "scale": return Customization.PaletteMappingTarget.Scale;
        case "scaleborder": return Customization.PaletteMappingTarget.ScaleBorder;
        case "stripborder": return Customization.PaletteMappingTarget.StripBorder;
        case "label": return Customization.PaletteMappingTarget.Label;
        case "capcolor": return Customization.PaletteMappingTarget.CapColor;
        case "numericalcharacter": return Customization.PaletteMappingTarget.NumericalCharacter;
        case "cover": return Customization.PaletteMappingTarget.Cover;
        // Section names keep their digit with no space, so "Section 1" does not match and throws.
        case "section1": return Customization.PaletteMappingTarget.Section1;
        case "section2": return Customization.PaletteMappingTarget.Section2;
        case "section3": return Customization.PaletteMappingTarget.Section3;
        case "alternatesection1": return Customization.PaletteMappingTarget.AlternateSection1;
        case "alternatesection2": return Customization.PaletteMappingTarget.AlternateSection2;
        case "alternatesection3": return Customization.PaletteMappingTarget.AlternateSection3;
        // "NotDefined" parses like any other name; it is a real member and not the failure path,
        // which throws instead.
        case "notdefined": return Customization.PaletteMappingTarget.NotDefined;
        // The message quotes the text as passed in, not the lowered and trimmed form.
        default: throw new FormatException(string.Format("Impossible to convert \"{0}\" to \"PaletteMappingTarget\".", value));
      }
    }

    /// <summary>
    /// Accepts only single named values and "all"; combined text such as "DoubleBuffer,
    /// BorderClipping" is not split and throws FormatException.
    /// </summary>
    static public PerformanceSettings ConvertToPerformanceSettings(string value)
    {
      // Lowering comes before trimming; for example "\tAll " becomes "all" and returns
      // PerformanceSettings.All.
      switch (value.ToLowerInvariant().Trim())
      {
        case "none": return PerformanceSettings.None;
        case "doublebuffer": return PerformanceSettings.DoubleBuffer;
        case "appliedstartandsweepangle": return PerformanceSettings.AppliedStartAndSweepAngle;
        case "appliedradius": return PerformanceSettings.AppliedRadius;
        case "borderclipping": return PerformanceSettings.BorderClipping;
        case "optimizedinvalidation": return PerformanceSettings.OptimizedInvalidation;
        // "all" maps to the All member as declared, not to a value combined here from the other
        // cases.
        case "all": return PerformanceSettings.All;
        // An empty or whitespace-only string trims to "" and lands here.
        default: throw new FormatException(string.Format("Impossible to convert \"{0}\" to \"PerformanceSettings\".", value));
      }
    }

    static public System.Drawing.StringAlignment ConvertToStringAlignment(string value)
    {
      // Case is ignored, so "CENTER" and "Center" both return StringAlignment.Center.
      switch (value.ToLowerInvariant().Trim())
      {
        case "near": return System.Drawing.StringAlignment.Near;
        case "center": return System.Drawing.StringAlignment.Center;
        case "far": return System.Drawing.StringAlignment.Far;
        default: throw new FormatException(string.Format("Impossible to convert \"{0}\" to \"StringAlignment\".", value));
      }
    }

    static public System.Drawing.ContentAlignment ConvertToContentAlignment(string value)
    {
      // Trim removes only leading and trailing whitespace, so "Top Left" keeps its inner space and
      // throws, while " topleft " parses.
      switch (value.ToLowerInvariant().Trim())
      {
        case "topleft": return System.Drawing.ContentAlignment.TopLeft;
        case "topcenter": return System.Drawing.ContentAlignment.TopCenter;
        case "topright": return System.Drawing.ContentAlignment.TopRight;
        case "middleleft": return System.Drawing.ContentAlignment.MiddleLeft;
        case "middlecenter": return System.Drawing.ContentAlignment.MiddleCenter;
        case "middleright": return System.Drawing.ContentAlignment.MiddleRight;
        case "bottomleft": return System.Drawing.ContentAlignment.BottomLeft;
        case "bottomcenter": return System.Drawing.ContentAlignment.BottomCenter;
        case "bottomright": return System.Drawing.ContentAlignment.BottomRight;
        // Because only single names are listed, text naming a flag combination cannot be parsed
        // into ContentAlignment.
        default: throw new FormatException(string.Format("Impossible to convert \"{0}\" to \"ContentAlignment\".", value));
      }
    }
    #endregion
  }
}
