/*
 * Forwards the IDigitalGaugeCoreService Value and FormattedValue getters to same-named properties
 * on a target object, read by reflection.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	/// <summary>
	/// Proxy implementation for the IDigitalGaugeCoreService interface
	/// </summary>
	[ProxyDescription("IDigitalGaugeCoreService"), System.Reflection.Obfuscation(Feature="renaming")]
	internal class ProxyDigitalGaugeCoreService : BaseProxy, IDigitalGaugeCoreService
	{
		public ProxyDigitalGaugeCoreService(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IDigitalGaugeCoreService Members

		/// <summary>
		/// Specifies the Value property
		/// </summary>
		object IDigitalGaugeCoreService.Value
		{
			get
			{
				PropertyInfo info = this.GetPropertyInfo("Value");

				// No cast is applied, so whatever the target's Value holds reaches the caller
				// unchanged, null included.
				return info.GetValue(this.Target, new object[]{});
			}
		}

		string IDigitalGaugeCoreService.FormattedValue 
		{ 
			get 
			{
				PropertyInfo info = this.GetPropertyInfo("FormattedValue");

				// A reference cast: null passes through, while a non-string value throws
				// InvalidCastException.
				return (string)info.GetValue(this.Target, new object[]{});
			}
		}

		#endregion	
	}
}
