/*
 * Hides the Color entry of a section element in the grid, on top of the shared expandable-element
 * filtering. Generated code still creates the section through its parameterless constructor.
 */
using System;
using System.Reflection;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer
{
	internal class BaseSectionTypeConverter : InstanceDescriptorElementTypeConverter
	{
		#region Methods

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection properties = base.GetProperties(context, value, attributes);

			return ShareUtils.RemoveProperty(properties, "Color");
		}
		#endregion
	}
}
