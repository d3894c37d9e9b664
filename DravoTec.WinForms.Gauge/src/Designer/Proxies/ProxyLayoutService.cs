/*
 * Forwards ILayoutService.HasAnchoredPoint to the same-named public method of a target object
 * through reflection, returning its result unboxed to bool.
 */
using System;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	/// <summary>
	/// Proxy implementation for the ILayoutService interface
	/// </summary>
	[ProxyDescription("ILayoutService"), System.Reflection.Obfuscation(Feature="renaming")]
	internal class ProxyLayoutService : BaseProxy, ILayoutService
	{
		public ProxyLayoutService(object target, Type targetType) : base(target, targetType)
		{
		}

		#region ILayoutService Members

		bool ILayoutService.HasAnchoredPoint(object obj)
		{
			// The method is resolved by name on each call; if none is found, that becomes an
			// Exception with message "Binding".
			MethodInfo info = this.TargetType.GetMethod("HasAnchoredPoint");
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
