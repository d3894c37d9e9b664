/*
 * Keeps exactly one of two competing format settings visible: a custom value format hides
 * Decimals, and any other format hides FormatCustom.
 */
using System;
using System.Reflection;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.CalculatedValues;

namespace DravoTec.WinForms.Gauge.Designer
{
	internal class ValueFormatTypeConverter : ExpandableObjectConverter
	{
		#region Methods

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection properties = base.GetProperties(context, value, attributes);

			// The service is reached through the owning object in the grid context, so context
			// must not be null here, and the service is used without a null test.
			ProviderProxy proxy = new ProviderProxy(context.Instance);

			IGaugeValueFormatService service = (IGaugeValueFormatService)proxy.GetService(typeof(IGaugeValueFormatService));

			if ( !service.IsCustomValueFormat(value) )
				properties = ShareUtils.RemoveProperty(properties, "FormatCustom");
			else
				properties = ShareUtils.RemoveProperty(properties, "Decimals");

			return properties;
		}
		#endregion
	}
}
