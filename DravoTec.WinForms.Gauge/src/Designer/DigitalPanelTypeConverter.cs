/*
 * Hides the Font property of the digital panel gauge, after all the filtering that
 * BaseGaugeTypeConverter applies to gauges.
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
	internal class DigitalPanelTypeConverter : BaseGaugeTypeConverter
	{
		#region Methods

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection properties = base.GetProperties(context, value, attributes);

			return ShareUtils.RemoveProperty(properties, "Font");
		}
		#endregion
	}
}
