/*
 * Hides the AnchorPoint entry of layout attributes unless ILayoutService reports that the element
 * has an anchored point.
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
	internal class LayoutAttributesTypeConverter : ExpandableElementTypeConverter
	{
		#region Methods

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection properties = base.GetProperties(context, value, attributes);

			// The lookup goes through the layout attributes object itself, not through the grid
			// context's instance.
			ProviderProxy proxy = new ProviderProxy(value);

			ILayoutService service = (ILayoutService)proxy.GetService(typeof(ILayoutService));

			StringCollection propertiesToRemove = new StringCollection();

			// The result is used without a null test, so ProviderProxy must resolve ILayoutService
			// for this element before the grid shows it.
			if ( !service.HasAnchoredPoint(value) )
				propertiesToRemove.Add("AnchorPoint");

			return ShareUtils.RemoveProperties(properties, propertiesToRemove);
		}
		#endregion
	}
}
