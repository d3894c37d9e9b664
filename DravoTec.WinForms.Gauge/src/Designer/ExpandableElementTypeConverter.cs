/*
 * Base converter for expandable gauge elements: it shows an element as short text in its grid row
 * and trims the element's sub-properties using services reached through ProviderProxy.
 * PositionCustom is hidden for positioned elements whose position is not custom. ColorTransparency
 * is shown only for elements that the gauge core service treats as indicators.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer
{
	internal class ExpandableElementTypeConverter  : ExpandableObjectConverter
	{
		#region Methods

		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
		{
			if ( destinationType == typeof(string) )
				return true;

			return base.CanConvertTo(context, destinationType);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)			 
		{
			if ( destinationType == typeof(string) )
			{
				// When ToString is not overridden it returns the full type name, and the short
				// name is shown instead, so a type A.B.Widget displays as "Widget".
				if ( value.ToString() == value.GetType().FullName )
					return value.GetType().Name;
				return value.ToString();
			}

			return base.ConvertTo (context, culture, value, destinationType);
		}

		public override bool GetPropertiesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection properties = base.GetProperties(context, value, attributes);

			// The services are reached through the owning object from the grid context when there
			// is one, falling back to the element itself.
			ProviderProxy proxy = new ProviderProxy(context != null ? context.Instance : value);

			StringCollection propertiesToRemove = new StringCollection();

			IBaseGaugeCoreService baseGaugeCore = (IBaseGaugeCoreService)proxy.GetService(typeof(IBaseGaugeCoreService));

			if ( ( baseGaugeCore != null ) 
				&& ( baseGaugeCore.HasPosition(value) )
				&& ( !baseGaugeCore.HasCustomPosition(value) ) )
			{
				propertiesToRemove.Add("PositionCustom");
			}

			IGaugeCoreService gaugeCore = (IGaugeCoreService)proxy.GetService(typeof(IGaugeCoreService));

			// A missing gauge core service also hides ColorTransparency.
			if ( ( gaugeCore == null ) || ( !gaugeCore.IsIndicator(value) ) )
			{
				propertiesToRemove.Add("ColorTransparency");
			}

			return ShareUtils.RemoveProperties(properties, propertiesToRemove);
		}
		#endregion
	}
}
