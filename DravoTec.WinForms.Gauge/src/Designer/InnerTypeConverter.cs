/*
 * Answers every TypeConverter question by handing it to an inner converter that a subclass picks
 * for each call through GetInnerTypeConverter, passing the descriptor context and all arguments
 * along unchanged. This covers property support, validation, instance creation, standard values
 * and conversion in both directions.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.ComponentModel.Design.Serialization;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Designer.Services;
using System.Drawing.Design;

namespace DravoTec.WinForms.Gauge.Designer
{
    /// <summary>
    /// A subclass only chooses which converter answers, so this class behaves exactly like that
    /// converter until a subclass overrides one of these members further.
    /// </summary>
    internal abstract class InnerTypeConverter : TypeConverter
    {
        /// <summary>
        /// Called again for every forwarded call, so an implementation may return a fresh or
        /// context-dependent converter each time; the result is used directly and must not be null.
        /// </summary>
        protected abstract TypeConverter GetInnerTypeConverter(ITypeDescriptorContext context);

        #region Managed Properties

        public override bool GetPropertiesSupported(ITypeDescriptorContext context)
        {
            return GetInnerTypeConverter(context).GetPropertiesSupported(context);
        }

        public override bool IsValid(ITypeDescriptorContext context, object value)
        {
            return GetInnerTypeConverter(context).IsValid(context, value);
        }

        /// <summary>
        /// Expandable sub-properties in the grid appear only when the inner converter supplies them
        /// for this value.
        /// </summary>
        public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
        {
            return GetInnerTypeConverter(context).GetProperties(context, value, attributes);
        }

        #endregion

        #region Instance Creation

        public override bool GetCreateInstanceSupported(ITypeDescriptorContext context)
        {
            return GetInnerTypeConverter(context).GetCreateInstanceSupported(context);
        }

        public override object CreateInstance(ITypeDescriptorContext context, System.Collections.IDictionary propertyValues)
        {
            return GetInnerTypeConverter(context).CreateInstance(context, propertyValues);
        }

        #endregion

        #region Standard Values

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return GetInnerTypeConverter(context).GetStandardValuesSupported(context);
        }

        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return GetInnerTypeConverter(context).GetStandardValuesExclusive(context);
        }

        /// <summary>
        /// The drop-down list in the grid comes from the inner converter, so its exclusiveness and
        /// contents change with it.
        /// </summary>
        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            return GetInnerTypeConverter(context).GetStandardValues(context);
        }

        #endregion

        #region Conversion

        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            return GetInnerTypeConverter(context).CanConvertFrom(context, sourceType);
        }

        /// <summary>
        /// Parsing and formatting are forwarded as they are; the designer converters built on this
        /// class override these two to add or remove annotation text.
        /// </summary>
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            return GetInnerTypeConverter(context).ConvertFrom(context, culture, value);
        }

        public override bool CanConvertTo(ITypeDescriptorContext context, Type destType)
        {
            return GetInnerTypeConverter(context).CanConvertTo(context, destType);
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType)
        {
            return GetInnerTypeConverter(context).ConvertTo(context, culture, value, destType);
        }

        #endregion
    }
}
