/*
 * Forwards GetProvider to a run-time target through reflection and returns the target's result
 * unchanged as object. If the target type has no public method named GetProvider, it throws an
 * Exception with the message "Binding".
 */
using System;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	[ProxyDescription("IGaugeServiceProviderContainer")]
	class ProxyGaugeServiceProviderContainer : BaseProxy, IGaugeServiceProviderContainer
	{
		public ProxyGaugeServiceProviderContainer(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IGaugeServiceProviderContainer Members

		object IGaugeServiceProviderContainer.GetProvider()
		{
			MethodInfo mi = TargetType.GetMethod("GetProvider");
			if (mi != null)
			{
				object[] tempParameters = new object[0];
				Object tempResult = mi.Invoke(Target, tempParameters);
				return tempResult;
			}
			throw new Exception("Binding");
		}

		#endregion
	}
}
