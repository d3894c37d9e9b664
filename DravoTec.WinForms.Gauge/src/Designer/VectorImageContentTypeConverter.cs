/*
 * Shows vector image content in the grid as "(Empty)" or "(Content)" only, with no expandable
 * sub-properties and no editing by typed text.
 */
using System;
using System.Globalization;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer
{
	internal class VectorImageContentTypeConverter : TypeConverter
	{
		#region Methods
		public override bool GetPropertiesSupported(ITypeDescriptorContext context)
		{
			return false;
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
		{
			// Refusing strings keeps the grid cell from accepting typed text; other source types
			// are left to the base TypeConverter.
			if ( sourceType == typeof(string) )
				return false;

			return base.CanConvertFrom (context, sourceType);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if ( destinationType == typeof(string) )
			{
				if ( value == null )
					return "(Empty)";
				else
					return "(Content)";
			}

			return base.ConvertTo (context, culture, value, destinationType);
		}
		#endregion
	}
}
