/*
 * Turns a gauge's main indicator property into a drop-down of indicator type names. Picking a name
 * builds a new indicator of that type and copies the current indicator's settings into it, so
 * switching type keeps the configured values. IsMainIndicator decides when the list and the
 * conversion apply. GetProperties also hides DraggableCursor and OriginCustom when the indicator
 * cannot use them.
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
	internal class MainIndicatorTypeConverter : InstanceDescriptorElementTypeConverter
	{
		#region Methods

		public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
		{
			return IsMainIndicator(context);
		}

		private bool IsMainIndicator(ITypeDescriptorContext context)
		{
			try
			{
				// This is a substring test on the property name, so any property whose name
				// contains "Main" qualifies; a null PropertyDescriptor or any other exception is
				// caught and counts as not main.
				if ( ( context != null ) && ( context.Instance != null ) && ( context.PropertyDescriptor.Name.IndexOf("Main") >= 0 ) )
				{
					return true;
				}
			}
			catch
			{
			}

			return false;
		}
			
		public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
		{
			// Exclusive, so the user can only pick one of the listed type names and cannot type
			// free text.
			return true;
		}

		public override TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
		{
			ProviderProxy proxy = new ProviderProxy(context.Instance);

			IGaugeCoreService service = (IGaugeCoreService)proxy.GetService(typeof(IGaugeCoreService));

			StringCollection types = new StringCollection();

			foreach ( Type variableType in service.ValidIndicatorTypes )
				types.Add(variableType.Name);
			
			return new System.ComponentModel.TypeConverter.StandardValuesCollection(types);
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
		{
			if ( sourceType == typeof(string) && IsMainIndicator(context) )
				return true;
			
			return base.CanConvertFrom (context, sourceType);
		}

		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
		{
			if ( value.GetType() == typeof(string) && IsMainIndicator(context) )
			{
				ProviderProxy proxy = new ProviderProxy(context.Instance);

				IGaugeCoreService service = (IGaugeCoreService)proxy.GetService(typeof(IGaugeCoreService));

				object mainIndicator = service.MainIndicator;

				// Matching uses the short type Name: the first matching type wins, and a name with
				// no match drops through to the base conversion.
				foreach ( Type variableType in service.ValidIndicatorTypes )
				{
					if ( variableType.Name == (string)value )
					{
						ConstructorInfo constructor = variableType.GetConstructor( new Type[] {} );

						object o = constructor.Invoke(new object[] {});

						// The new instance receives the settings of the indicator it replaces
						// before it is returned as the new property value.
						service.CopyIndicatorProperties(mainIndicator, o);

						return o;
					}
				}
			}

			return base.ConvertFrom (context, culture, value);
		}

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection properties = base.GetProperties(context, value, attributes);

			ProviderProxy proxy = new ProviderProxy(value);

			IBaseGaugeCoreService baseGauge = (IBaseGaugeCoreService)proxy.GetService(typeof(IBaseGaugeCoreService));

			// DraggableCursor is only considered in a Windows Forms host, and there it is hidden
			// unless the indicator can be dragged.
			if ( baseGauge.IsWinForms )
			{
				IGaugeCoreService service = (IGaugeCoreService)proxy.GetService(typeof(IGaugeCoreService));

				if ( !service.IsDraggableIndicator(value) )
					properties = ShareUtils.RemoveProperty(properties, "DraggableCursor");
			}

			IGaugeFillerService service2 = (IGaugeFillerService)proxy.GetService(typeof(IGaugeFillerService));

			// OriginCustom is hidden only for fillers without a custom origin; when there is no
			// filler service, it stays.
			if ( ( service2 != null ) && ( service2.IsFiller(value) ) && ( !service2.IsCustomOriginFiller(value) ) )
				properties = ShareUtils.RemoveProperty(properties, "OriginCustom");

			return properties;
		}
		#endregion
	}
}
