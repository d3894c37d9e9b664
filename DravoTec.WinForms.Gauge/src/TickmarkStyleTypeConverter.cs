/*
 * Gives the property grid a converter for TickmarkStyle by passing that type to the shared
 * StyleTypeConverter base.
 */
using System.ComponentModel;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Customization;

namespace DravoTec.WinForms.Gauge
{
	#region TickmarkStyleTypeConverter
	internal class TickmarkStyleTypeConverter : DravoTec.WinForms.Gauge.Designer.StyleTypeConverter
	{
		public TickmarkStyleTypeConverter() : base(typeof(TickmarkStyle)) 
		{}
	}
	#endregion
}
