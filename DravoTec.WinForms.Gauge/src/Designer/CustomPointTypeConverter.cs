/*
 * Converts a two-valued struct to and from an "a, b" string, and to an InstanceDescriptor for
 * designer code generation. Subclasses supply the two property names, the fallback type and the
 * value type. Values are built by reflection through a public constructor taking two ValueType
 * arguments, and read back through the two named properties. Parsing and formatting both use the
 * invariant culture, so "1.5, 2" round-trips under any UI culture. GetProperties lists the
 * expanded subproperties with the first value before the second.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design.Serialization;
using System.Globalization;
using System.Reflection;
using System.Text;

namespace DravoTec.WinForms.Gauge.Designer {
	internal abstract class CustomPointTypeConverter : ExpandableObjectConverter {
		protected abstract string Value1Name { get; }
		protected abstract string Value2Name { get; }
		protected abstract Type CustomPointType { get; }
		protected virtual Type ValueType { get { return typeof(float); } }

		/// <summary>
		/// Asks for a public constructor with exactly two ValueType parameters, for example (float,
		/// float) with the default value type.
		/// </summary>
		private ConstructorInfo GetConstructor(Type pointType) {
			return pointType.GetConstructor(new[] { this.ValueType, this.ValueType });
		}

		private object CreateInstance(object value1, object value2, Type pointType) {
			var ci = this.GetConstructor(pointType);
			return ci.Invoke(new[] { value1, value2 });
		}
			
		/// <summary>
		/// Any failure reading either property is rethrown as InvalidCastException, with the
		/// original exception kept as the inner one. GetProperty returns null for a missing name,
		/// so that case also ends here.
		/// </summary>
		private void GetValue(object point, out object value1, out object value2) {
			try {
				value1 = point.GetType().GetProperty(Value1Name).GetValue(point, new object[] { });
				value2 = point.GetType().GetProperty(Value2Name).GetValue(point, new object[] { });
			}
			catch (Exception ex) {
				throw new InvalidCastException(string.Format("The object does not contain properties {0} and {1}", Value1Name, Value2Name), ex);
			}
		}
		
		public override bool GetCreateInstanceSupported(ITypeDescriptorContext context) {
			return true;
		}

		/// <summary>
		/// The designer passes the edited subproperty values keyed by name. They are given to the
		/// constructor in Value1Name, Value2Name order.
		/// </summary>
		public override object CreateInstance(ITypeDescriptorContext context, System.Collections.IDictionary propertyValues) {
			var ci = this.GetConstructor(context.PropertyDescriptor.PropertyType);
			return ci.Invoke(new[] { propertyValues[Value1Name], propertyValues[Value2Name] });
		}

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, System.Attribute[] attributes) {
			var c = TypeDescriptor.GetProperties(value.GetType(), attributes);
			string[] propertyOrder = { Value1Name, Value2Name };
			return c.Sort(propertyOrder);
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, Type t) {
			// converstion from string only, for now
			if (t == typeof(string)) {
				return true;
			}
			return base.CanConvertFrom(context, t);
		}

		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType) {
			if (destinationType == typeof(System.ComponentModel.Design.Serialization.InstanceDescriptor) ||
				destinationType == typeof(string)) {
					return true;
			}
			return base.CanConvertTo(context, destinationType);
		}
		
		/// <summary>
		/// Strips square brackets, so "[1" becomes "1" and " 2]" becomes " 2".
		/// </summary>
		private static string ProcessSplit(string split) {
			StringBuilder sb = new StringBuilder(split);
			sb.Replace("[", string.Empty);
			sb.Replace("]", string.Empty);
			return sb.ToString();
		}

		/// <summary>
		/// Without a context, a null point type comes from context being absent rather than from
		/// the descriptor. Example: "1.5, 2" splits into "1.5" and " 2", each parsed with the
		/// invariant culture.
		/// </summary>
		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo info, object value) {
			if (value is string) {
				var type = context != null 
					? context.PropertyDescriptor.PropertyType 
					: this.CustomPointType;	// Without a context, fall back to the converter's own point type.

				var split = ((string)value).Trim();
				var values = split.Split(new[] { ',' });
				object value1 = 0, value2 = 0;
				var converter = TypeDescriptor.GetConverter(this.ValueType);
				// Only the first two pieces are used, so "3, 4, 5" gives (3, 4).
				if (values.Length >= 2) {
					try {
						value1 = converter.ConvertFromInvariantString(ProcessSplit(values[0]));
						value2 = converter.ConvertFromInvariantString(ProcessSplit(values[1]));
					}
					catch {
						// Any parse failure becomes an ArgumentException naming the input and the
						// target type.
						throw new ArgumentException(string.Format("Cannot convert '{0}' to type {1}", value, type));
					}
				}
				else if (split.Length == 0) {
					value1 = converter.ConvertFromInvariantString("0");
					value2 = converter.ConvertFromInvariantString("0");
				}
				return this.CreateInstance(value1, value2, type);
			}
			return base.ConvertFrom(context, info, value);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType) {
			object value1, value2;
			// Runs for every destination type, so a value without the two properties throws before
			// the base conversion is tried.
			this.GetValue(value, out value1, out value2);

			if (destType == typeof(string)) {
				// Uses the invariant culture, matching the parsing in ConvertFrom.
				return Format(value1, value2);
			}
			if (destType == typeof(InstanceDescriptor)) {
				// The constructor comes from the value's runtime type, so generated code calls
				// that type's two-argument constructor.
				var ci = this.GetConstructor(value.GetType());

				return new InstanceDescriptor(ci, new[] {value1, value2});
			}
			return base.ConvertTo(context, culture, value, destType);
		}

		/// <summary>
		/// Example: 1.5f and 2f give "1.5, 2".
		/// </summary>
		public static string Format(object value1, object value2) {
			return string.Format(CultureInfo.InvariantCulture, "{0}, {1}", value1, value2);
		}
	}
}
