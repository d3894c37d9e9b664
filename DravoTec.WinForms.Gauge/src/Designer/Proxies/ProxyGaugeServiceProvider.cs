/*
 * Forwards IGaugeServiceProvider to a run-time target through reflection. The property is read
 * through GetPropertyInfo, and the methods are found by name and invoked. A missing method throws
 * an Exception with the message "Binding".
 */
using System;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	[ProxyDescription("IGaugeServiceProvider")]
	class ProxyGaugeServiceProvider : BaseProxy, IGaugeServiceProvider
	{
		public ProxyGaugeServiceProvider(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IGaugeServiceProvider Members

		Assembly IGaugeServiceProvider.CoreAssembly
		{
      get
      {
        return (Assembly)this.GetPropertyInfo("CoreAssembly").GetValue(base.Target, new object[0]);
      }
		}

		object IGaugeServiceProvider.GetService(Type type)
		{
			MethodInfo mi = TargetType.GetMethod("GetService");
			if (mi != null)
			{
				object[] tempParameters = new object[1];
				tempParameters[0] = type;
				Object tempResult = mi.Invoke(Target, tempParameters);
				// The service comes back as whatever object the target returns, including null,
				// with no cast.
				return tempResult;
			}
			throw new Exception("Binding");
		}

		object IGaugeServiceProvider.GetParametrizedService(Type type, object parameter)
		{
			// Type and parameter are passed by position as the target method's two arguments.
			MethodInfo mi = TargetType.GetMethod("GetParametrizedService");
			if (mi != null)
			{
				object[] tempParameters = new object[2];
				tempParameters[0] = type;
				tempParameters[1] = parameter;
				Object tempResult = mi.Invoke(Target, tempParameters);
				return tempResult;
			}
			throw new Exception("Binding");
		}

		#endregion
	}
}
