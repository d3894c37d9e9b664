/*
 * Designer-time converters for gauge element properties, most of them wrapping a standard or
 * gauge-specific inner converter and changing only the text shown in the property grid.
 * BindableTypeConverter shows a data-binding marker in place of a bound value and drops the
 * binding when a new value is typed. ExtraInformationTypeConverter appends text that its
 * subclasses compute: AutoTypeConverter adds a Linked, Palette or Auto tag read from Is-prefixed
 * methods on the edited instance, and AppliedTypeConverter adds the effective Applied value.
 * Parsing reverses these decorations by stripping the added tags before the inner converter sees
 * the text. The remaining classes convert colors, gauge fonts and font sizes between text, objects
 * and InstanceDescriptors.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.ComponentModel;
using System.ComponentModel.Design.Serialization;
using System.Globalization;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;
using static DravoTec.WinForms.Gauge.Designer.Services.GaugeServiceProvider;
using System.Drawing;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Primitives;
using System.Drawing.Design;
using System.Xml.Schema;

namespace DravoTec.WinForms.Gauge.Designer
{
    #region T Extra Information Type Converters

    #region Bindable Converters

    /// <summary>
    /// Keeps one inner converter, given at construction and reused for every call, and changes only
    /// string display and parsing, so a bound property shows a marker and typing a value unbinds
    /// it.
    /// </summary>
    internal abstract class BindableTypeConverter : InnerTypeConverter
    {
        public BindableTypeConverter(TypeConverter innerDescriptor)
        {
            m_innerDescriptor = innerDescriptor;
        }

        /// <summary>
        /// Text shown in the grid in place of the value while the property is data bound.
        /// </summary>
        const string c_dataBindingKey = "(DataBound)";

        readonly TypeConverter m_innerDescriptor;
        /// <summary>
        /// The same inner instance answers every call regardless of context.
        /// </summary>
        protected override TypeConverter GetInnerTypeConverter(ITypeDescriptorContext context)
        {
            return m_innerDescriptor;
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            // Only string display with a context is affected; without a context, or for other
            // target types, the inner converter's result is returned unchanged.
            if (context != null && destinationType == typeof(string))
            {
                // The context instance is treated as a gauge element; RelatedGauge being set is
                // taken as the element sitting on a gauge in a designer.
                IElement element = ((IElement)context.Instance);
                // If inside the design mode.
                if (element.RelatedGauge != null)
                {
                    ProviderProxy providerProxy = new ProviderProxy(context.Instance);
                    var baseGaugeService = (IBaseGaugeCoreService)providerProxy.GetService(typeof(IBaseGaugeCoreService));
                    // WebForms and WinForms gauges record bindings differently: the WebForms
                    // branch reads a boolean IsDataFieldBounded property by reflection, and an
                    // element type without that property shows its value normally.
                    if (baseGaugeService.IsWebForms)
                    {
                        Type elementType = context.Instance.GetType();
                        PropertyInfo isBoundedPropertyInfo = elementType.GetProperty("IsDataFieldBounded");
                        if (isBoundedPropertyInfo != null &&
                            (bool)isBoundedPropertyInfo.GetValue(context.Instance, null))
                            return c_dataBindingKey;
                    }
                    else
                    {
                        // The WinForms branch asks the gauge's binding manager for a binding on
                        // this element keyed by the property name; any non-null result counts as
                        // bound.
                        BindingState bundleProvider =
                            element.RelatedGauge.BindingManager.GetDataBinding(element, context.PropertyDescriptor.Name);
                        if (bundleProvider != null)
                            return c_dataBindingKey;
                    }
                }
            }

            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            // Conversion runs first, so text that the inner converter rejects throws here and the
            // existing binding stays in place.
            object result = base.ConvertFrom(context, culture, value);
            if (context != null)
            {
                IElement element = ((IElement)context.Instance);
                // A successful edit of a bound property removes its binding, so a typed value
                // replaces the data source; elements not attached to a gauge skip this step.
                if (element.RelatedGauge != null)
                    element.RelatedGauge.BindingManager.RemoveDataBinding(element, context.PropertyDescriptor.Name);
            }
            return result;
        }
    }

    internal class BindableObjectTypeConverter : BindableTypeConverter
    {
        public BindableObjectTypeConverter() :
            base(new ObjectTypeConverter())
        {
        }
    }

    internal class BindableDoubleTypeConverter : BindableTypeConverter
    {
        public BindableDoubleTypeConverter()
            : base(new DoubleConverter())
        {
        }
    }

    /// <summary>
    /// Stacks both layers: the bound marker from this class around the auto-value annotations of
    /// AutoDoubleTypeConverter.
    /// </summary>
    internal class AutoBindableDoubleTypeConverter : BindableTypeConverter
    {
        public AutoBindableDoubleTypeConverter()
            : base(new AutoDoubleTypeConverter())
        {
        }
    }

    #endregion

    /// <summary>
    /// Base for converters that append text after the inner converter's string. The inner converter
    /// comes from a factory chosen in the constructor, and subclasses supply the appended text
    /// through AppendExtraInformation.
    /// </summary>
    internal abstract class ExtraInformationTypeConverter : InnerTypeConverter
    {
        readonly TypeConverterFactory m_typeConverterFactory;

        /// <summary>
        /// Called only for string conversion with a non-null context; str already holds the inner
        /// converter's text, and an implementation may append to it or rewrite it.
        /// </summary>
        protected abstract void AppendExtraInformation(ITypeDescriptorContext context, object value, StringBuilder str);

        #region Constructor/ Destructor
        /// <summary>
        /// Define a type converter that is able to support extra information in the
        /// designer: on the string related to the value there is the appending of other
        /// information. This is used for custom related types.
        /// </summary>
        protected ExtraInformationTypeConverter(Type type, bool isEnum)
        {
            // For enums the type argument is the enum itself and gets wrapped in an EnumConverter;
            // otherwise it is a TypeConverter type that is instantiated by reflection.
            if (isEnum == true)
            {
                m_typeConverterFactory = new
                    DelayedEnumTypeConverterFactory(type);
            }
            else
            {
                m_typeConverterFactory = new
                    DefaultTypeConverterFactory(type);
            }
        }

        #endregion

        #region IOptimizedObject Members

        protected override TypeConverter GetInnerTypeConverter(ITypeDescriptorContext context)
        {
            return m_typeConverterFactory.GetTypeConverter(context);
        }

        #endregion

        #region Type Converter Factory

        abstract class TypeConverterFactory
        {
            public abstract TypeConverter GetTypeConverter(ITypeDescriptorContext context);
        }
        /// <summary>
        /// Each call produces a new converter, so no state survives between forwarded calls.
        /// </summary>
        class DefaultTypeConverterFactory : TypeConverterFactory
        {
            public DefaultTypeConverterFactory(Type typeConverterType)
                : base()
            {
                m_typeConverterType = typeConverterType;
            }

            public override TypeConverter GetTypeConverter(ITypeDescriptorContext context)
            {
                // Uses the public parameterless constructor, which the converter type must have
                // for the invocation to succeed.
                ConstructorInfo ci = m_typeConverterType.GetConstructor(new Type[] { });
                return (TypeConverter)ci.Invoke(new object[] { });

            }

            #region Privates

            readonly Type m_typeConverterType;
            #endregion
        }
        class DelayedEnumTypeConverterFactory : TypeConverterFactory
        {
            public DelayedEnumTypeConverterFactory(Type enumType)
            {
                m_enumType = enumType;
            }

            public override TypeConverter GetTypeConverter(ITypeDescriptorContext context)
            {
                Type enumType;
                // With a context, the EnumConverter is built for the property's actual type, so
                // one converter class can serve properties of other enum types; the constructor's
                // type is used only without a context.
                if (context != null)
                    enumType = context.PropertyDescriptor.PropertyType;
                else
                    enumType = m_enumType;

                return new EnumConverter(enumType);
            }

            #region Privates

            readonly Type m_enumType;
            #endregion
        }

        #endregion

        #region Managed Conversion

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType)
        {
            if (destType == typeof(string))
            {
                if (context != null)
                {
                    StringBuilder str = new StringBuilder();
                    // The inner converter's result is cast to string, so it must yield a string
                    // for this target type.
                    str.Append((string)this.GetInnerTypeConverter(context).ConvertTo(context, culture, value, destType));
                    AppendExtraInformation(context, value, str);
                    return str.ToString();
                }
            }
            return this.GetInnerTypeConverter(context).ConvertTo(context, culture, value, destType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            if (context != null)
            {
                // A null or whitespace-only entry resets the property and returns its value after
                // the reset; clearing the box of a property with a default value restores that
                // default instead of failing to parse.
                if (value == null || (value is string && ((string)value).Trim() == string.Empty))
                {
                    context.PropertyDescriptor.ResetValue(context.Instance);
                    return context.PropertyDescriptor.GetValue(context.Instance);
                }
            }
            // Any other input goes straight to the inner converter through the base forwarding.
            return base.ConvertFrom(context, culture, value);
        }

        #endregion
    }

    #region Auto Type Converters
    /// <summary>
    /// Placed on a property to choose how AutoTypeConverter shows an auto value; GetOption matches
    /// this exact type only, not subclasses.
    /// </summary>
    internal sealed class AutoTypeConverterOptionAttribute : Attribute
    {
        public AutoTypeConverterOptionAttribute(AutoTypeConverterOption option)
        {
            m_option = option;
        }

        readonly AutoTypeConverterOption m_option;
        public AutoTypeConverterOption Option
        {
            get
            {
                return m_option;
            }
        }
    }

    /// <summary>
    /// Converter class intended to manage Auto Values resolution
    /// </summary>
    internal abstract class AutoTypeConverter : ExtraInformationTypeConverter
    {
        /// <summary>
        /// Outcome of probing one prefix; ReflectionError means the instance has no matching Is
        /// method, so the next prefix is tried.
        /// </summary>
        private enum AutoTypeResult
        {
            ReflectionError,
            IsAuto,
            IsNotAuto
        }

        /// <summary>
        /// Order matters: the first prefix whose Is method returns true decides the tag, so Linked
        /// wins over Palette and Palette over Auto.
        /// </summary>
        readonly string[] m_prefixes = new string[] { "Linked", "Palette", "Auto" };

        protected AutoTypeConverter(Type type)
            : this(type, false)
        {
        }

        protected AutoTypeConverter(Type type, bool isEnum)
            : base(type, isEnum)
        {
        }

        /// <summary>
        /// Returns the option of the first AutoTypeConverterOptionAttribute on the property, and
        /// HasAutoCalculatedValue when there is none or no context.
        /// </summary>
        private AutoTypeConverterOption GetOption(ITypeDescriptorContext context)
        {
            const AutoTypeConverterOption defaultOption = AutoTypeConverterOption.HasAutoCalculatedValue;
            AutoTypeConverterOption option = defaultOption;

            if (context != null)
            {
                foreach (Attribute attr in context.PropertyDescriptor.Attributes)
                {
                    if (attr.GetType() == typeof(AutoTypeConverterOptionAttribute))
                    {
                        AutoTypeConverterOptionAttribute optionAttr = (AutoTypeConverterOptionAttribute)attr;
                        option = optionAttr.Option;
                        break;
                    }
                }
            }

            return option;
        }

        /// <summary>
        /// Looks up a public method named Is + prefix + the property's display name and invokes it
        /// without arguments, treating the result as bool. For example, prefix Palette on a
        /// property shown as Color gives IsPaletteColor.
        /// </summary>
        private AutoTypeResult ExtractAutoType(ITypeDescriptorContext context, object value, string prefix)
        {          
            MethodInfo methodInfo = context.Instance.GetType().
                GetMethod(string.Format("Is{0}{1}", prefix, context.PropertyDescriptor.DisplayName));
            if (methodInfo != null)
            {
                if ((bool)methodInfo.Invoke(context.Instance, new object[] { }))
                    return AutoTypeResult.IsAuto;
                else
                    return AutoTypeResult.IsNotAuto;
            }

            return AutoTypeResult.ReflectionError;
        }

        protected override void AppendExtraInformation(ITypeDescriptorContext context, object value, StringBuilder str)
        {
            Object instance = ShareUtils.ProcessContextInstance(context.Instance);
            PropertyInfo displayNameInfo = null;
            try
            {
                // Reads the current value of the property whose name equals the display name on
                // the processed instance; an ambiguous name leaves the text without a tag.
                displayNameInfo = instance.GetType().GetProperty(context.PropertyDescriptor.DisplayName);
            }
            catch (AmbiguousMatchException)
            {
                return;
            }

            Object contextValue = displayNameInfo.GetValue(instance, new object[] { });
            // Tags are added only when the value being shown is the property's current value, so
            // other values passed through this converter, such as drop-down entries, stay plain.
            if (!contextValue.Equals(value))
                return;


            AutoTypeConverterOption defaultOption = GetOption(context);

            // To manage Linked, Palette and Auto types, if any.
            foreach (string prefix in m_prefixes)
            {
                AutoTypeResult result = ExtractAutoType(context, value, prefix);
                if (result != AutoTypeResult.ReflectionError)
                {
                    if (result == AutoTypeResult.IsAuto)
                    {
                        // With HasAutoCalculatedValue the tag follows the value, as in "Red
                        // (Auto)"; any other option clears the value text and shows only "(Auto)".
                        switch (defaultOption)
                        {
                            case AutoTypeConverterOption.HasAutoCalculatedValue:
                                {
                                    str.Append(FormatPrefix(prefix));
                                    break;
                                }

                            case AutoTypeConverterOption.HasNoAutoCalculatedValue:
                            default:
                                {
                                    str.Length = 0;
                                    str.Append(FormatPrefix(prefix).Trim());
                                    break;
                                }
                        }
                        // Only the first prefix that reports an auto state is used.
                        break;
                    }
                }
            }
            return;
        }

        private static string FormatPrefix(string prefix)
        {
            return string.Format(" ({0})", prefix);
        }

        /// <summary>
        /// Removes every "(Linked)", "(Palette)" or "(Auto)" from typed text before parsing. "Red
        /// (Auto)" becomes "Red ", and "(Auto)" alone becomes empty, which the base ConvertFrom
        /// treats as a reset to the default.
        /// </summary>
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo info, object value)
        {
            if (value is string)
            {
                StringBuilder builder = new StringBuilder((string)value);
                foreach (string prefix in m_prefixes)
                {
                    builder.Replace(FormatPrefix(prefix).Trim(), string.Empty);
                }
                value = builder.ToString();
            }
            return base.ConvertFrom(context, info, value);
        }
    }

    /// <summary>
    /// Converter for Adjusted and Palette properties.
    /// </summary>
    internal class AdjustedColorTypeConverter : ColorConverter
    {
        /// <summary>
        /// Name used in both directions for Color.Empty; parsing compares it case-insensitively.
        /// </summary>
        private const string c_emptyColorName = "Empty";

        /// <summary>
        /// Maps a color to the first public static Color property with equal A, R, G and B, so a
        /// color built from ARGB 255, 255, 0, 0 is reported as Red; with no match the color is
        /// returned as it is.
        /// </summary>
        private Color GetKnownColor(Color color)
        {
            foreach (PropertyInfo info in typeof(Color).GetProperties(BindingFlags.Static | BindingFlags.Public))
            {
                Color knownC = (Color)info.GetValue(null, new object[] { });

                if (knownC.R == color.R && knownC.B == color.B && knownC.G == color.G && knownC.A == color.A)
                {
                    return knownC;
                }
            }

            return color;
        }

        /// <summary>
        /// Matches the trimmed text exactly and case-sensitively against Color property names; an
        /// unknown name throws FormatException, which ConvertFrom swallows.
        /// </summary>
        private Color GetKnownColor(string colorName)
        {
            foreach (PropertyInfo info in typeof(Color).GetProperties(BindingFlags.Static | BindingFlags.Public))
            {
                if (info.Name == colorName.Trim())
                    return (Color)info.GetValue(null, new object[] { });
            }

            throw new FormatException(string.Format("\"{0}\" is not a known color.", colorName));
        }

        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            if (sourceType == typeof(string))
                return true;

            return base.CanConvertFrom(context, sourceType);
        }

        /// <summary>
        /// Parsing order is the Empty name, then a Color property name, and only then the standard
        /// ColorConverter rules.
        /// </summary>
        public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
        {
            if (value is string)
            {
                if (((string)value).ToLower().Trim() == c_emptyColorName.ToLower().Trim())
                    return Color.Empty;
                else
                {
                    try
                    {
                        Color c = GetKnownColor((string)value);
                        return c;
                    }
                    catch
                    {
                    }
                }
            }
            return base.ConvertFrom(context, culture, value);
        }

        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
        {
            if (destinationType == typeof(string))
                return true;
            return base.CanConvertTo(context, destinationType);
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType)
        {
            if (destType == typeof(string))
            {
                // Empty is handled before the named-color lookup so that it always renders as
                // "Empty".
                Color c = (Color)value;
                if (c == Color.Empty)
                    return c_emptyColorName;

                ColorConverter colorConverter = new ColorConverter();
                // A new ColorConverter formats the named equivalent, so a color equal to a named
                // one shows that name rather than its components.
                return colorConverter.ConvertTo(context, culture, GetKnownColor((Color)value), destType);
            }
            return base.ConvertTo(context, culture, value, destType);
        }
    }

    /// <summary>
    /// Adds auto tags to color display, with AdjustedColorTypeConverter doing the actual color
    /// conversion.
    /// </summary>
    internal class AutoColorTypeConverter : AutoTypeConverter
    {
        public AutoColorTypeConverter()
            : base(typeof(AdjustedColorTypeConverter))
        {

        }
    }

    internal class AutoGaugeFontTypeConverter : AutoTypeConverter
    {
        public AutoGaugeFontTypeConverter()
            : base(typeof(GaugeFontTypeConverter))
        {

        }
    }

    /// <summary>
    /// Passes isEnum as true, so the inner converter is an EnumConverter for the property's type
    /// rather than an instance of the given type.
    /// </summary>
    internal abstract class AutoEnumTypeConverter : AutoTypeConverter
    {
        protected AutoEnumTypeConverter(Type enumType)
            : base(enumType, true)
        {
        }
    }

    /// <summary>
    /// Position is the enum used only when no context is available.
    /// </summary>
    internal class AutoPositionTypeConverter : AutoEnumTypeConverter
    {
        public AutoPositionTypeConverter()
            : base(typeof(Position))
        {

        }
    }

    internal class AutoValueFormatTypeConverter : AutoEnumTypeConverter
    {
        public AutoValueFormatTypeConverter()
            : base(typeof(ValueFormatType))
        {

        }
    }

    internal class AutoTickmarkStyleConverter : AutoTypeConverter
    {
        public AutoTickmarkStyleConverter()
            : base(typeof(TickmarkStyleTypeConverter))
        {

        }
    }

    internal class AutoLabelOrientationTypeConverter : AutoTypeConverter
    {
        public AutoLabelOrientationTypeConverter()
            : base(typeof(LabelOrientationTypeConverter))
        {

        }
    }

    internal class AutoPaletteTypeConverter : AutoTypeConverter
    {
        public AutoPaletteTypeConverter()
            : base(typeof(PaletteTypeConverter))
        {

        }
    }

    internal class AutoBooleanTypeConverter : AutoTypeConverter
    {
        public AutoBooleanTypeConverter()
            : base(typeof(BooleanConverter))
        {

        }
    }

    internal class AutoIntTypeConverter : AutoTypeConverter
    {
        public AutoIntTypeConverter()
            : base(typeof(Int32Converter))
        {

        }
    }

    internal class AutoDoubleTypeConverter : AutoTypeConverter
    {
        public AutoDoubleTypeConverter()
            : base(typeof(DoubleConverter))
        {

        }
    }

    internal class AutoFloatTypeConverter : AutoTypeConverter
    {
        public AutoFloatTypeConverter()
            : base(typeof(SingleConverter))
        {

        }
    }

    internal class AutoCultureInfoConverter : AutoTypeConverter
    {
        public AutoCultureInfoConverter()
            : base(typeof(CultureInfoConverter))
        {

        }
    }

    #region Non Elements Converter

    /// <summary>
    /// Text property with a suggested list of the standard .NET numeric format specifiers:
    /// currency, exponential, percent, number and fixed-point. The list is not exclusive, so any
    /// other format string can be typed.
    /// </summary>
    internal class AutoCustomFormatConverter : AutoTypeConverter
    {
        public AutoCustomFormatConverter()
            : base(typeof(StringConverter))
        {

        }

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }

        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return false;
        }

        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            return new StandardValuesCollection(new string[]{ "C","E","P","N","F"});
        }
    }
    #endregion

    #endregion

    #region Applied Type Converters

    /// <summary>
    /// After the set value, shows the computed Applied counterpart of the property when it differs
    /// from that value.
    /// </summary>
    internal abstract class AppliedTypeConverter : ExtraInformationTypeConverter
    {
        public AppliedTypeConverter(Type typeConverter)
            : base(typeConverter, false)
        {

        }

        protected override void AppendExtraInformation(ITypeDescriptorContext context, object value, StringBuilder str)
        {
            //Retrieve the Applied*** value and show it.
            PropertyInfo appliedValueInfo = context.Instance.GetType().GetProperty("Applied" + context.PropertyDescriptor.DisplayName, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);

            // The counterpart is a property named Applied plus the display name, public or not,
            // such as AppliedMaximum for a property shown as Maximum; without such a property
            // nothing is appended.
            if (appliedValueInfo != null)
            {
                object appliedValue = null;

                // An InvalidOperationException, thrown directly or wrapped by reflection, means
                // the value cannot be computed yet. The placeholder is appended and appliedValue
                // stays null, so no second tag follows; other wrapped exceptions are rethrown.
                try
                {
                    appliedValue = appliedValueInfo.GetValue(context.Instance, new object[] { });
                }
                catch (InvalidOperationException)
                {
                    str.Append(" (Applied: To Be Computed)");
                }
                catch (TargetInvocationException ex)
                {
                    if (!(ex.InnerException is InvalidOperationException))
                        throw;
                    str.Append(" (Applied: To Be Computed)");
                }

                // Equal values add nothing. A set value of 0 with an applied value of 10 shows "0
                // (Applied: 10)", with the applied part formatted by the inner converter without a
                // context and in the current culture.
                if (appliedValue != null && !appliedValue.Equals(value))
                    str.Append(" (Applied: " + GetInnerTypeConverter(context).ConvertTo(appliedValue, typeof(string)) + ")");
            }
        }

        /// <summary>
        /// Cuts the text at the first "(Applied:" so the annotation is not parsed, turning "0
        /// (Applied: 10)" into "0 "; text starting with the marker (index 0) is kept whole. The
        /// result goes straight to the inner converter, skipping the empty-text reset of the base
        /// class.
        /// </summary>
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo info, object value)
        {
            if (value is string)
            {
                string stringValue = (string)value;
                int index = stringValue.IndexOf("(Applied:");
                if (index > 0)
                    value = stringValue.Remove(index, stringValue.Length - index);
            }

            return GetInnerTypeConverter(context).ConvertFrom(context, info, value);
        }
    }

    #region Numeric
    internal class AppliedFloatTypeConverter : AppliedTypeConverter
    {
        public AppliedFloatTypeConverter()
            : base(typeof(SingleConverter))
        {
        }
    }

    internal class AppliedDoubleTypeConverter : AppliedTypeConverter
    {
        public AppliedDoubleTypeConverter()
            : base(typeof(DoubleConverter))
        {
        }
    }
    #endregion
    #endregion

    #region Gauge Font Type Converters

    /// <summary>
    /// Converter to be set to GaugeFont properties in the .NET PropertyGrid.
    /// </summary>
    internal class GaugeFontTypeConverter : ExpandableObjectConverter
    {
        /// <summary>
        /// Puts Name and Size first in the expanded grid entry; PropertyDescriptorCollection.Sort
        /// lists the other properties alphabetically after them.
        /// </summary>
        public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
        {
            PropertyDescriptorCollection pdc = base.GetProperties(context, value, attributes);
            string[] sortedProperties = { "Name", "Size" };
            return pdc.Sort(sortedProperties);
        }

        public override bool GetCreateInstanceSupported(ITypeDescriptorContext context)
        {
            return true;
        }

        /// <summary>
        /// Rebuilds a font from the sub-property values the grid collects, using the font service
        /// obtained from the edited instance through ProviderProxy.
        /// </summary>
        public override object CreateInstance(ITypeDescriptorContext context, System.Collections.IDictionary propertyValues)
        {
            ProviderProxy providerProxy = new ProviderProxy(context.Instance);
            var service = (IGaugeFontService)providerProxy.GetService(typeof(IGaugeFontService));
            object name = propertyValues["Name"];
            object size = propertyValues["Size"];
            object bold = propertyValues["Bold"];
            object italic = propertyValues["Italic"];
            object strikeout = propertyValues["Strikeout"];
            object underline = propertyValues["Underline"];
            object fixedSize = propertyValues["FixedSize"];

            // A missing Name, Size or FixedSize falls back to the service defaults, and a missing
            // style flag counts as off.
            if (name == null)
            {
                name = service.DefaultFontFamily.Name;
            }

            if (size == null)
            {
                size = service.DefaultFontSize;
            }
            if (fixedSize == null)
            {
                fixedSize = service.DefaultFixedFontSize;
            }

            // Each set flag is OR-ed in, so Bold and Italic both true give FontStyle.Bold |
            // FontStyle.Italic.
            FontStyle newStyle = FontStyle.Regular;

            if (bold != null && (bool)bold)
                newStyle = newStyle | FontStyle.Bold;
            if (italic != null && (bool)italic)
                newStyle = newStyle | FontStyle.Italic;
            if (strikeout != null && (bool)strikeout)
                newStyle = newStyle | FontStyle.Strikeout;
            if (underline != null && (bool)underline)
                newStyle = newStyle | FontStyle.Underline;

            return service.CreateFont((string)name, size, fixedSize, newStyle);
        }

        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            if (sourceType == typeof(string))
                return true;

            return base.CanConvertFrom(context, sourceType);
        }

        //from string to GaugeFont
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            // Only strings are parsed here, and the value must not be null because its type is
            // read first; other source types go to the ExpandableObjectConverter base.
            if (value.GetType() == typeof(string))
            {
                //create a service object which will let us create GaugeFonts; use the context object for this if it has been provided
                IGaugeFontService service;
                ProviderProxy providerProxy;
                // Without a context, a new GaugeFontService supplies the defaults and creates the
                // font.
                if (context != null)
                {
                    providerProxy = new ProviderProxy(context.Instance);
                    service = (IGaugeFontService)providerProxy.GetService(typeof(IGaugeFontService));
                }
                else
                    service = new GaugeFontService();

                //to do the conversion, have to parse the incoming string into Family Name, Size, Style and size in points.
                //will apply regular expressions repeatedly to the incoming string; code below sets up skeleton regex's to apply. New pieces will be appended to
                //each beginning string as we proceed
                string[] regExBases = { @"^([^,]*)", @"\s*,\s*([^,]*)", @"\s*,\s*style=([^=,]*)", @"\s*,([^,A-Z]*)" };
                // The expected text is "Family, Size, style=Style, Points". Before each pass the
                // end anchor is removed, so pass n matches the first n+1 fields anchored at both
                // ends: "Arial" matches on the first pass, "Arial" followed by a size name on the
                // second, and so on. When no pass matches, FormatException is thrown.
                System.Text.StringBuilder currRegEx = new System.Text.StringBuilder();
                //initialize return val to null
                object returnVal = null;
                //each pass of the loop below adds one more parameter to the regular expression being matched
                for (int ii = 0; ii < regExBases.Length; ii++)
                {
                    //remove the tie into the end of string at the end of the current string
                    currRegEx.Replace("$", "");
                    //until we're to the end of the string, add on a regular expression which can be applied repeatedly. These are intended to
                    //progressively parse the incoming string into Family Name, Size, and Style.
                    currRegEx.Append(regExBases[ii]);
                    //for each of the successively detailed regular expressions, append a tie back to the end of the incoming string
                    currRegEx.Append(@"$");
                    //create the real regular expression object
                    System.Text.RegularExpressions.Regex currRegExObj =
                        new System.Text.RegularExpressions.Regex(currRegEx.ToString(),
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Singleline);
                    //create the result of the match
                    System.Text.RegularExpressions.Match resultsOfMatch = currRegExObj.Match((string)value);
                    //the following test determines whether we've detected a success, and more importantly, if we've detected the appropriate number of parameters
                    if (resultsOfMatch.Success && resultsOfMatch.Groups.Count == (ii + 2))
                    {
                        //group 1 is always family name, group 2 is always size, and group 3 is always style (if present--will gen. assume a default otherwise)
                        string familyName = resultsOfMatch.Groups[1].Value;
                        // Fields absent from the text keep the service's default size and style,
                        // and the points default to 12.
                        object size = service.DefaultFontSize;
                        FontStyle style = service.DefaultFontStyle;

                        //size of font, in points, may be different from size type enum; if specified, capture it.
                        float fontSizeInPoints = 12.0F;
                        // Size text is parsed by an EnumConverter for the type of the service's
                        // default size, so it must be a value that converter accepts.
                        if (resultsOfMatch.Groups.Count >= 3)
                        {
                            System.ComponentModel.EnumConverter sizeConverter =
                                new System.ComponentModel.EnumConverter(service.DefaultFontSize.GetType());
                            size = sizeConverter.ConvertFrom(resultsOfMatch.Groups[2].Value);
                        }
                        //if style was specified, work it out also
                        if (resultsOfMatch.Groups.Count >= 4)
                        {
                            System.ComponentModel.EnumConverter styleConverter =
                                new System.ComponentModel.EnumConverter(service.DefaultFontStyle.GetType());
                            style = (FontStyle)styleConverter.ConvertFrom(resultsOfMatch.Groups[3].Value);
                        }
                        //after figuring out (or assuming) size type and font style, figure out (or assume) size for font
                        if (resultsOfMatch.Groups.Count >= 5)
                        {
                            // Points are read with Int32.Parse, so " 14" works but "10.5" throws
                            // FormatException.
                            fontSizeInPoints = Int32.Parse(resultsOfMatch.Groups[4].Value);
                        }
                        // A size whose name is Fixed selects the fixed-size factory, which takes
                        // only family, points and style; any other size is passed to CreateFont
                        // along with the points.
                        if (size.ToString() == "Fixed")
                            returnVal = service.CreateFixedSizeFont
                                (familyName, fontSizeInPoints, style);
                        else
                            returnVal = service.CreateFont(familyName, size, fontSizeInPoints, style);
                        //all done--can jump out of loop
                        break;
                    }
                }

                //if a conversion was accomplished, return it; otherwise indicate that we can't convert this data.
                if (returnVal != null)
                    return returnVal;
                else
                    throw new FormatException(string.Format("Impossible to convert \"{0}\" to GaugeFont", value));
            }
            return base.ConvertFrom(context, culture, value);
        }

        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
        {
            // Offering InstanceDescriptor lets the designer serializer write the font as a
            // constructor call in generated code.
            if (destinationType == typeof(InstanceDescriptor))
                return true;

            return base.CanConvertTo(context, destinationType);
        }

        //from GaugeFont to InstanceDescriptor
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType)
        {
            // Describes the font as a call to the value type's constructor taking family name,
            // size and style, with the argument values read back through the font service; points
            // are not among the arguments.
            if (destType == typeof(InstanceDescriptor))
            {
                //create a service object which will let us create GaugeFonts; use the context object for this if it has been provided
                IGaugeFontService service;
                ProviderProxy providerProxy;
                if (context != null)
                {
                    providerProxy = new ProviderProxy(context.Instance);
                    service = (IGaugeFontService)providerProxy.GetService(typeof(IGaugeFontService));
                }
                else
                    service = new GaugeFontService();

                //create a temporary parameter array to use in constructing the constructor
                object[] tempParameters =
                    new object[3] { service.GetFamily(value).Name,    //really is a string
					service.GetSize(value),			                //could be an enum or a number
					service.GetStyle(value) };	                //is an enum

                //create an array of types to use to retrieve the proper constructor
                Type[] tempParameterTypes =
                    new Type[3] { typeof(String),
					service.DefaultFontSize.GetType(),	//service returns Type for data in question
					typeof(FontStyle) };

                //create an info object which allows us to retrieve the constructor most closely coresponding to what we passed in
                ConstructorInfo tempInfo = value.GetType().GetConstructor(tempParameterTypes);

                //return a new object which describes an instance of the object in question
                return new InstanceDescriptor(tempInfo, tempParameters);
            }
            return base.ConvertTo(context, culture, value, destType);
        }
    }

    /// <summary>
    /// Converter to be set to the GaugeFont.Size property in the .NET PropertyGrid.
    /// </summary>
    internal class GaugeFontSizeTypeConverter : EnumConverter
    {
        /// <summary>
        /// Converts GaugeFontSize values, accepting positive whole numbers as well as member names.
        /// </summary>
        public GaugeFontSizeTypeConverter()
            : base(typeof(GaugeFontSize))
        {
        }

        /// <summary>
        /// The drop-down offers only the enum members, although numbers can still be typed.
        /// </summary>
        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return true;
        }

        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            TypeConverter convertor = IntConverter;

            if (convertor.CanConvertFrom(sourceType))
                return true;

            return base.CanConvertFrom(context, sourceType);
        }

        /// <summary>
        /// Input that Int32Converter reads as a positive number is cast straight to GaugeFontSize
        /// even when no member has that value, so "14" gives (GaugeFontSize)14. Zero, negatives and
        /// non-numbers fall through to parsing by member name.
        /// </summary>
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            TypeConverter convertor = IntConverter;
            try
            {
                int sizeInPoints = (int)convertor.ConvertFrom(value);
                if (sizeInPoints > 0)
                    return (GaugeFontSize)sizeInPoints;
            }
            catch 
            {
            }
            return base.ConvertFrom(context, culture, value);
        }

        /// <summary>
        /// Looked up through TypeDescriptor on every use.
        /// </summary>
        private static TypeConverter IntConverter
        {
            get
            {
                return TypeDescriptor.GetConverter(typeof(int));
            }
        }

        /// <summary>
        /// Defined members render by name and any other value renders as its number, so
        /// (GaugeFontSize)14 shows as "14", matching what ConvertFrom accepts.
        /// </summary>
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string))
            {
                GaugeFontSize size = (GaugeFontSize)value;

                Array values = Enum.GetValues(typeof(GaugeFontSize));

                foreach (GaugeFontSize val in values)
                {
                    if (size == val)
                        return base.ConvertTo(context, culture, value, destinationType);
                }

                return IntConverter.ConvertTo(context, culture, (int)size, destinationType);
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }

    #endregion

    #endregion
}
