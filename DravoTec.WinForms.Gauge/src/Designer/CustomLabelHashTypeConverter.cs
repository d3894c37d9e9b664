/*
 * Shows the label mapping property in the grid as the fixed text "(Mapping)" instead of its
 * contents, whatever the value holds.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Globalization;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer
{
	/// <summary>
	/// Summary description for CustomLabelHashTypeConverter.
	/// </summary>
	internal class CustomLabelHashTypeConverter : TypeConverter
	{
		public CustomLabelHashTypeConverter()
		{
		}

		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
		{
			if ( destinationType == typeof(string) )
				return true;

			return base.CanConvertTo (context, destinationType);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			// Only display as a string is replaced; every other destination type goes to the base
			// TypeConverter, which handles it as usual.
			if ( destinationType == typeof(string) )
				return "(Mapping)";

			return base.ConvertTo (context, culture, value, destinationType);
		}
	}
}
