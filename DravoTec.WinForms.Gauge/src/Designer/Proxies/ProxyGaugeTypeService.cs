/*
 * Answers three IGaugeTypeService classification checks (indicator, title, related to the digital
 * panel) by invoking same-named public methods on a target object through reflection and unboxing
 * each answer to bool.
 */
using System;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	/// <summary>
	/// Proxy implementation for the IGaugeTypeService interface
	/// </summary>
	[ProxyDescription("IGaugeTypeService"), System.Reflection.Obfuscation(Feature="renaming")]
	internal class ProxyGaugeTypeService : BaseProxy, IGaugeTypeService
	{
		public ProxyGaugeTypeService(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IGaugeTypeService Members

		bool IGaugeTypeService.IsIndicator(object obj)
		{
			// GetMethod runs again on every request; it returns null when the target type has no
			// public method of that name, and that becomes an Exception with message "Binding".
			MethodInfo info = this.TargetType.GetMethod("IsIndicator");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			// A null result, as from a target method declared void, throws when unboxed to bool.
			return (bool)result;
		}

		bool IGaugeTypeService.IsTitle(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("IsTitle");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		bool IGaugeTypeService.IsRelatedToDigitalPanel(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("IsRelatedToDigitalPanel");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		#endregion
	}
}
