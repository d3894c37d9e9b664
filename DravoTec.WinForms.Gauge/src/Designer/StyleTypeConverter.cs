/*
 * Converts objects of one style type to and from their name so a designer can list, show, edit and
 * serialize them. The type needs a string Name property, a public constructor taking one string,
 * and public static properties that serve as presets. ConvertTo yields the Name, or an
 * InstanceDescriptor for that constructor. ConvertFrom cleans a typed string and passes it to the
 * same constructor, so a name round-trips into a new instance.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Globalization;
using System.Reflection;

namespace DravoTec.WinForms.Gauge.Designer {
	internal abstract class StyleTypeConverter: TypeConverter {
		/// <summary>
		/// Fallback type for ConvertFrom when no context supplies the property type.
		/// </summary>
		private readonly Type m_styleType;

		protected StyleTypeConverter(Type styleType) {
			m_styleType = styleType;
		}

		public override bool GetStandardValuesSupported(ITypeDescriptorContext context) {
			// Presets need the context, since GetStandardValues reads the property type from it.
			return context != null;
		}

		public override bool GetStandardValuesExclusive(ITypeDescriptorContext context) {
			// Non-exclusive, so typed names outside the preset list still reach ConvertFrom.
			return false;
		}

		public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context) {
			if(context != null) {
				ArrayList values = new ArrayList();
				// Every public static property's value becomes one preset, and GetValue with a
				// null target works because the properties are static.
				PropertyInfo[] properties = context.PropertyDescriptor.PropertyType.GetProperties(BindingFlags.Static | BindingFlags.Public);
				foreach (PropertyInfo property in properties) {
					values.Add(property.GetValue(null, new object[0]));
				}
				return new StandardValuesCollection(values);
			} else {
				return base.GetStandardValues(context);
			}
		}

		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType) {
			if(destinationType == typeof(string) || destinationType == typeof(System.ComponentModel.Design.Serialization.InstanceDescriptor)) {
				return true;
			} else {
				return base.CanConvertTo(context, destinationType);
			}
		}

		private string GetName(object value) {
			PropertyInfo propertyInfo = value.GetType().GetProperty("Name");
			return (string)propertyInfo.GetValue(value, new object[0]);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType) {
			if(destinationType == typeof(string)) {
				return GetName(value);
			} else if(destinationType == typeof(System.ComponentModel.Design.Serialization.InstanceDescriptor)) {
				Type type = value.GetType();
				ConstructorInfo constructorInfo = type.GetConstructor(new Type[] {typeof(string)});
				return new System.ComponentModel.Design.Serialization.InstanceDescriptor(constructorInfo, new object[]{GetName(value)});
			} else {
				return base.ConvertTo(context, culture, value, destinationType);
			}
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) {
			if(sourceType == typeof(string)) {
				return true;
			} else {
				return base.CanConvertFrom(context, sourceType);
			}
		}

		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) {
			if(value.GetType() == typeof(string)) {
				string instanceName = (string)value;
				// Colons and semicolons are removed anywhere in the string, then whitespace is
				// trimmed: " Gold;" becomes "Gold".
				instanceName = instanceName.Replace(";", "").Replace(":", "");
				instanceName = instanceName.Trim();
				Type type = null;
				if(context != null) {
					type = context.PropertyDescriptor.PropertyType;
				} else {
					type = m_styleType;
				}
				ConstructorInfo constructorInfo = type.GetConstructor(new Type[] {typeof(string)});
				return constructorInfo.Invoke(new object[] {instanceName});
			} else {
				return base.ConvertFrom(context, culture, value);
			}
		}
	}
}
