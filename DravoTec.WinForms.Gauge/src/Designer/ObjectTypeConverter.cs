using System;
using System.ComponentModel;
using System.ComponentModel.Design.Serialization;
using System.Globalization;
using System.Reflection;

namespace DravoTec.WinForms.Gauge.Designer {
	/// <summary>
	/// Provides a type converter to convert <see cref="Object"/> properties.
	/// </summary>
	/// <remarks>This type converter is needed for Wizard Designer Source Code Generation.</remarks>
	public class ObjectTypeConverter : TypeConverter {
		/// <summary>
		/// Determines whether to convert from the input <see cref="Type"/> provided.
		/// </summary>
		/// <param name="context">A <see cref="ITypeDescriptorContext"/> that provides a format context.</param>
		/// <param name="sourceType">A <see cref="Type"/> that represents the type you want to convert from. </param>
		/// <returns><b>true</b> if this converter can perform the conversion; otherwise, <b>false</b>.</returns>
		/// <remarks>Converstion is only availab,e when the conversion is from a string.</remarks>
		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) {
			// We only provide converstions from string to numbers or dates.
			if (sourceType == typeof(string)) {
				// A string is parsed as int first, then double, then DateTime, and kept as a
				// string if all three fail.
				return true;
			}
			return base.CanConvertFrom(context, sourceType);
		}

		/// <summary>
		/// Converts an input <see cref="Object"/> to the output type.
		/// </summary>
		/// <param name="context">A <see cref="ITypeDescriptorContext"/> that provides a format context.</param>
		/// <param name="culture">A <see cref="CultureInfo"/> that specifies the culture to represent the number </param>
		/// <param name="value">The <see cref="Object"/> to convert.</param>
		/// <returns>An <see cref="Object"/> representing the converted value.</returns>
		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) {
			// It must be a string. We try to convert it to the most basic numeric and temporal types.
			// Or keep it as a string if each conversion fails.
			if(value is string) {
				try {
					var intTc = new Int32Converter();
					// Order matters: "5" becomes an int, "5.5" a double, and only text that fails
					// both is tried as a date.
					return intTc.ConvertFrom(context, culture, value);
				} catch { }
				try {
					var doubleTc = new DoubleConverter();
					return doubleTc.ConvertFrom(context, culture, value);
				} catch { }
				try {
					var dateTimeTc = new DateTimeConverter();
					if (((string)value).Trim().Length > 0)
						return dateTimeTc.ConvertFrom(context, culture, value);
				}
				catch { }
				return value;
			}
			return base.ConvertFrom(context, culture, value);
		}

		/// <summary>
		/// Determines whether to convert to the <see cref="Type"/> provided.
		/// </summary>
		/// <param name="context">A <see cref="ITypeDescriptorContext"/> that provides a format context.</param>
		/// <param name="destinationType">A <see cref="Type"/> that represents the type you want to convert to. </param>
		/// <returns><b>true</b> if this converter can perform the conversion; otherwise, <b>false</b>.</returns>
		/// <remarks>Conversion is only available when converting to <see cref="string"/> or <see cref="InstanceDescriptor"/>.</remarks>
		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType) {
			if (destinationType == typeof(string) ||
				destinationType == typeof(System.ComponentModel.Design.Serialization.InstanceDescriptor)) {
					return true;
			}
			return base.CanConvertTo(context, destinationType);
		}

		/// <summary>
		/// Converts a specified value to the specified type.
		/// </summary>
		/// <param name="context">A <see cref="ITypeDescriptorContext"/> that provides a format context.</param>
		/// <param name="culture">A <see cref="CultureInfo"/>. If null is passed, the current culture is assumed.</param>
		/// <param name="value">The <see cref="Object"/> to convert.</param>
		/// <param name="destinationType">The <see cref="Type"/> to convert the <i>value</i> parameter to. </param>
		/// <returns>An <see cref="Object"/> that represents the converted value.</returns>
		/// <remarks>Conversion is performed to a <see cref="string"/> or to an <see cref="InstanceDescriptor"/>.</remarks>
		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType) {
			// A DateTime is handed to DateTimeConverter for every destination type, including
			// InstanceDescriptor.
			if(value is DateTime) {
				var dateTimeTc = new DateTimeConverter();
				return dateTimeTc.ConvertTo(context, culture, value, destinationType);
			}
			if(destinationType == typeof(string)) {
				if(value is double) {
					var doubleTc = new DoubleConverter();
					return doubleTc.ConvertTo(context, culture, value, destinationType);
				}
				else {
				// Values other than double are formatted with the given culture through their
				// default string form.
				return string.Format(culture, "{0}", value);
				}
			}
			if(destinationType == typeof(System.ComponentModel.Design.Serialization.InstanceDescriptor)) {
				if(value is int) {
					// Generated code calls ObjectTypeConverter.ToInt(value), so the literal keeps
					// its int type when stored in an object property.
					return this.CreateCustomDescriptor("ToInt", value);
				}
				if(value is double) {
					return this.CreateCustomDescriptor("ToDouble", value);
				}
				if(value is string) {
					// Strings are emitted as new string(char[]) using the public string(char[])
					// constructor.
					var ci = typeof(string).GetConstructor(new[] { typeof(char[]) });
					var chars = ((string)value).ToCharArray();
					return new InstanceDescriptor(ci, new object[] { chars });
				}
			}
			return base.ConvertTo(context, culture, value, destinationType);
		}

		private InstanceDescriptor CreateCustomDescriptor(string functionName, object value) {
			var mi = this.GetType().GetMethod(functionName, BindingFlags.InvokeMethod | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static);
			return new InstanceDescriptor(mi, new object[] { value });
		}

		/// <summary>
		/// Converts the given object to the type of this converter.
		/// </summary>
		/// <param name="value">The <see cref="double value"/> to convert the to the type of this converter. </param>
		/// <returns>The type of the <see cref="double value"/> type.</returns>
		public static double ToDouble(double value) {
			return value;
		}

		/// <summary>
		/// Converts the given object to the type of this converter.
		/// </summary>
		/// <param name="value">The <see cref="int value"/> to convert the to the type of this converter. </param>
		/// <returns>The type of the <see cref="int value"/> type.</returns>
		public static int ToInt(int value) {
			return value;
		}
	}
}
