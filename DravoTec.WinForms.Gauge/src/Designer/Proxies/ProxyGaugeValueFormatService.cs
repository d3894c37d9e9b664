/*
 * Forwards IsCustomValueFormat to the same-named public method of a target object through
 * reflection and returns its answer unboxed to bool.
 */
using System;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	/// <summary>
	/// Proxy implementation for the IGaugeValueFormatService interface
	/// </summary>
	[ProxyDescription("IGaugeValueFormatService"), System.Reflection.Obfuscation(Feature="renaming")]
	internal class ProxyGaugeValueFormatService : BaseProxy, IGaugeValueFormatService
	{
		public ProxyGaugeValueFormatService(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IGaugeValueFormatService Members

		bool IGaugeValueFormatService.IsCustomValueFormat(object obj)
		{
			MethodInfo info = this.TargetType.GetMethod("IsCustomValueFormat");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			// The unboxing cast throws if the target returns null or a non-bool value; it does not
			// fall back to false.
			return (bool)result;
		}

		#endregion
	}
}
