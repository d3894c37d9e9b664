/*
 * Shows only the strip settings that fit the strip's kind, as IGaugeStripService reports it:
 * UseFullRangeForGradient only for gradient strips, Pattern only for pattern strips, and
 * AlternateColor for every kind except solid.
 */
using System;
using System.Reflection;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer
{
	internal class StripTypeConverter : InstanceDescriptorElementTypeConverter
	{
		#region Methods

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection properties = base.GetProperties(context, value, attributes);

			ProviderProxy proxy = new ProviderProxy(value);

			IGaugeStripService service = (IGaugeStripService)proxy.GetService(typeof(IGaugeStripService));

			StringCollection propertiesToRemove;

			propertiesToRemove = new StringCollection();

			// When the service cannot be found, no strip setting is hidden and only the base
			// element filtering applies.
			if ( service != null )
			{
				if ( !service.IsGradientStrip(value) )
					propertiesToRemove.Add("UseFullRangeForGradient");

				if ( service.IsSolidStrip(value) )
					propertiesToRemove.Add("AlternateColor");

				if ( !service.IsPatternStrip(value) )
					propertiesToRemove.Add("Pattern");
			}

			return ShareUtils.RemoveProperties(properties, propertiesToRemove);
		}
		#endregion
	}
}
