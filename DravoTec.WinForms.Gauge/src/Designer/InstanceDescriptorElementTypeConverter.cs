/*
 * Lets designer code generation recreate an element with its parameterless constructor, while
 * string display and property filtering come from ExpandableElementTypeConverter.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer
{
	internal class InstanceDescriptorElementTypeConverter : ExpandableElementTypeConverter
	{
		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
		{
			if ( destinationType == typeof(InstanceDescriptor) )
				return true;

			return base.CanConvertTo (context, destinationType);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)			 
		{
			if ( destinationType == typeof(InstanceDescriptor) )
			{
				ConstructorInfo constructor = value.GetType().GetConstructor(new Type[]{});

				// isComplete is false, so the serializer still writes the element's properties
				// after the constructor call; the descriptor by itself only creates an empty
				// instance.
				return new InstanceDescriptor(constructor, new object[]{}, false);
			}

			return base.ConvertTo (context, culture, value, destinationType);
		}
	}
}
