/*
 * Converts gauge values between text, Value objects and designer-generated code, and shows them as
 * plain text rather than an expandable node. Typed input is handed to NumericalValue.Parse. The
 * display shows calculated values by type name and all others by their formatted text. Code
 * generation rebuilds a value from its current number.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Forms;
using System.Reflection;
using DravoTec.WinForms.Gauge.CalculatedValues;

namespace DravoTec.WinForms.Gauge.Designer
{
	/// <summary>
	/// ValueTypeConverter handles conversion of gauge values to and from
	/// text and their serialization for the designer.
	/// </summary>
	internal class ValueTypeConverter : ExpandableObjectConverter
	{
        private const string c_typeKey = "Type";

		#region Constructors

		/// <summary>
		/// Initializes a new instance of the ValueTypeConverter class.
		/// </summary>
		public ValueTypeConverter() : base()
		{
			this.m_doubleConverter = new DoubleConverter();
		}

		#endregion

		#region Methods

		public override bool GetPropertiesSupported(ITypeDescriptorContext context)
		{
            return false;
		}

		public override bool CanConvertFrom(System.ComponentModel.ITypeDescriptorContext context, System.Type sourceType)
		{
			// Accepts exactly the source types DoubleConverter accepts, even though the conversion
			// itself goes through NumericalValue.Parse; m_doubleConverter is used only for this
			// check.
			return this.m_doubleConverter.CanConvertFrom( context, sourceType );
		}
	
		public override object ConvertFrom(System.ComponentModel.ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
		{
			if ( value == null )
				return null;

			// A value that is already a Value passes through unchanged; anything else, such as
			// grid text, goes to NumericalValue.Parse with 0.0 and the culture.
			if ( value is Value )
				return (Value)value;

			return NumericalValue.Parse(value, 0.0, culture); 
		}
	
		public override bool CanConvertTo(System.ComponentModel.ITypeDescriptorContext context, System.Type destinationType)
		{
			if ( ( destinationType == typeof(System.ComponentModel.Design.Serialization.InstanceDescriptor) ) || 
				 ( destinationType == typeof(string) ) )
			{
				return true;
			}

			return base.CanConvertTo (context, destinationType);
		}
	
		public override object ConvertTo(System.ComponentModel.ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, System.Type destinationType)
		{
			if ( destinationType == typeof(System.ComponentModel.Design.Serialization.InstanceDescriptor) )
			{
				Type type = value.GetType();

				// Emits a call to the value type's constructor that takes one double, fed with the
				// CurrentValue property read by reflection, so generated code recreates the value
				// from its current number.
				ConstructorInfo constructor = type.GetConstructor( new Type[] { typeof(System.Double) } );

				PropertyInfo property = value.GetType().GetProperty( "CurrentValue" );

				return new System.ComponentModel.Design.Serialization.InstanceDescriptor(constructor, new object[] { property.GetValue(value, new object[] { }) });
  			}

			if ( destinationType == typeof(string) )
			{
				// A calculated value that is not a NumericalValue is shown by its short type name;
				// every other value is formatted with the given culture.
				if ( ( !(value is NumericalValue) ) && ( value is CalculatedValue ) )
				{
					return value.GetType().Name;
				}
				else
				{
					return string.Format( culture, "{0}", value ); 
				}
			}

			return base.ConvertTo (context, culture, value, destinationType);
		}
		#endregion

		#region Fields

		private readonly DoubleConverter m_doubleConverter;

		#endregion
	}
}
