/*
 * Answers the two IGaugeFillerService checks by calling the public methods IsFiller and
 * IsCustomOriginFiller, found by name on the target type, against the target object, and unboxing
 * their results to bool.
 */
using System;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	/// <summary>
	/// Proxy implementation for the IGaugeFillerService interface
	/// </summary>
	[ProxyDescription("IGaugeFillerService"), System.Reflection.Obfuscation(Feature="renaming")]
	internal class ProxyGaugeFillerService : BaseProxy, IGaugeFillerService
	{
		public ProxyGaugeFillerService(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IGaugeFillerService Members

		bool IGaugeFillerService.IsFiller(object obj)
		{
			// A missing method becomes an Exception with message "Binding"; several overloads of
			// the name make GetMethod throw AmbiguousMatchException instead.
			MethodInfo info = this.TargetType.GetMethod("IsFiller");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{obj};
			object result;
			result = info.Invoke(this.Target, parameters);

			// A null or non-bool result makes this unboxing cast throw.
			return (bool)result;
		}

		/// <summary>
		/// IsCustomOriginFiller
		/// </summary>
		bool IGaugeFillerService.IsCustomOriginFiller(object filler)
		{
			MethodInfo info = this.TargetType.GetMethod("IsCustomOriginFiller");
			if (info == null)
				throw new Exception("Binding");
			object[] parameters;
			parameters = new object[]{filler};
			object result;
			result = info.Invoke(this.Target, parameters);

			return (bool)result;
		}

		#endregion
	}
}
