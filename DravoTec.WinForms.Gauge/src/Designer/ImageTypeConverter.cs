/*
 * Adjusts an image element's grid entries using what IImageService reports about it: Size is
 * hidden unless the image uses a custom size, and Layout is hidden while the image is stretched.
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
	internal class ImageTypeConverter : InstanceDescriptorElementTypeConverter
	{
		#region Methods

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection properties = base.GetProperties(context, value, attributes);

			// Unlike the base class, this looks up the service through the image element itself
			// rather than the grid context.
			ProviderProxy proxy = new ProviderProxy(value);

			IImageService service = (IImageService)proxy.GetService(typeof(IImageService));

			StringCollection propertiesToRemove;

			propertiesToRemove = new StringCollection();

			// Without the service, nothing beyond the base filtering is removed.
			if ( service != null )
			{
				if ( !service.IsCustomSize(value) )
					propertiesToRemove.Add("Size");

				if ( service.IsStretch(value) )
					propertiesToRemove.Add("Layout");
			}

			return ShareUtils.RemoveProperties(properties, propertiesToRemove);
		}
		#endregion
	}
}
