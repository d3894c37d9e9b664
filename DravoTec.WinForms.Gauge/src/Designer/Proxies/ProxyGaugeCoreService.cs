/*
 * Implements IGaugeCoreService by forwarding every member, through reflection, to a target object
 * whose type is only known at run time. Properties go through the base class's GetPropertyInfo,
 * and methods are looked up by name on TargetType and invoked with a freshly built argument array.
 * Each result is cast back to the interface's type, so the target's member must return exactly
 * that type or the cast throws. A method that cannot be found raises a plain Exception with the
 * message "Binding".
 */
using System;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
	[ProxyDescription("IGaugeCoreService")]
  class ProxyGaugeCoreService : BaseProxy, IGaugeCoreService
	{
		public ProxyGaugeCoreService(object target, Type targetType) : base(target, targetType)
		{
		}

		#region IGaugeCoreService Members

    object IGaugeCoreService.MainIndicator
    {
      get
      {
        // An empty index array reads a non-indexed property, and the value is handed back as
        // object with no conversion.
        return this.GetPropertyInfo("MainIndicator").GetValue(base.Target, new object[0]);
      }
    }

    double IGaugeCoreService.MainValue
    {
      get
      {
        // The cast unboxes, so the target property must yield a boxed double and not another
        // numeric type.
        return (double)this.GetPropertyInfo("MainValue").GetValue(base.Target, new object[0]);
      }
      set
      {
        this.GetPropertyInfo("MainValue").SetValue(base.Target, value, new object[0]);
      }
    }

    Type[] IGaugeCoreService.ValidIndicatorTypes
    {
      get
      {
        return (Type[])this.GetPropertyInfo("ValidIndicatorTypes").GetValue(base.Target, new object[0]);
      }
    }

    int IGaugeCoreService.GetScaleCount()
		{
			// GetMethod with only a name searches public methods and throws
			// AmbiguousMatchException if the target type has overloads of that name; null means no
			// such public method exists.
			MethodInfo mi = TargetType.GetMethod("GetScaleCount");
			if (mi != null)
			{
				object[] tempParameters = new object[0];
				// An exception thrown inside the target method reaches the caller wrapped in a
				// TargetInvocationException.
				Object tempResult = mi.Invoke(Target, tempParameters);
				return (int)tempResult;
			}
			throw new Exception("Binding");
		}

		int IGaugeCoreService.GetScaleIndex(object scale)
		{
			MethodInfo mi = TargetType.GetMethod("GetScaleIndex");
			if (mi != null)
			{
				object[] tempParameters = new object[1];
				tempParameters[0] = scale;
				Object tempResult = mi.Invoke(Target, tempParameters);
				return (int)tempResult;
			}
			throw new Exception("Binding");
		}

		int IGaugeCoreService.GetIndicatorCount(int scaleIndex)
		{
			MethodInfo mi = TargetType.GetMethod("GetIndicatorCount");
			if (mi != null)
			{
				object[] tempParameters = new object[1];
				tempParameters[0] = scaleIndex;
				Object tempResult = mi.Invoke(Target, tempParameters);
				return (int)tempResult;
			}
			throw new Exception("Binding");
		}

		bool IGaugeCoreService.IsDraggableIndicator(object indicator)
		{
			MethodInfo mi = TargetType.GetMethod("IsDraggableIndicator");
			if (mi != null)
			{
				object[] tempParameters = new object[1];
				tempParameters[0] = indicator;
				Object tempResult = mi.Invoke(Target, tempParameters);
				return (bool)tempResult;
			}
			throw new Exception("Binding");
		}

		void IGaugeCoreService.GetIndicatorIndex(object indicator, out int scaleIndex, out int indicatorIndex)
		{
			MethodInfo mi = TargetType.GetMethod("GetIndicatorIndex");
			if (mi != null)
			{
        // The out values must be assigned before use, and boxing them into the array gives the
        // target's by-ref parameters their starting values of -1.
        scaleIndex = -1;
        indicatorIndex = -1;
				object[] tempParameters = new object[3];
				tempParameters[0] = indicator;
        tempParameters[1] = scaleIndex;
        tempParameters[2] = indicatorIndex;
				// Invoke writes the by-ref results back into tempParameters, which is why they are
				// read from the array afterwards rather than from the locals.
				mi.Invoke(Target, tempParameters);
        scaleIndex = (int)tempParameters[1];
        indicatorIndex = (int)tempParameters[2];
      }
      else
      {
		    throw new Exception("Binding");
      }
		}

    bool IGaugeCoreService.IsMainIndicator(int scaleIndex, int indicatorIndex)
    {
      MethodInfo mi = TargetType.GetMethod("IsMainIndicator");
      if (mi != null)
      {
        object[] tempParameters = new object[2];
        tempParameters[0] = scaleIndex;
        tempParameters[1] = indicatorIndex;
        Object tempResult = mi.Invoke(Target, tempParameters);
        return (bool)tempResult;
      }
      throw new Exception("Binding");
    }

		double IGaugeCoreService.GetValue(int scaleIndex, int indicatorIndex)
		{
			MethodInfo mi = TargetType.GetMethod("GetValue");
			if (mi != null)
			{
				object[] tempParameters = new object[2];
				tempParameters[0] = scaleIndex;
				tempParameters[1] = indicatorIndex;
				Object tempResult = mi.Invoke(Target, tempParameters);
				return (double)tempResult;
			}
			throw new Exception("Binding");
		}

		string IGaugeCoreService.FormatValue(int scaleIndex, int indicatorIndex)
		{
			MethodInfo mi = TargetType.GetMethod("FormatValue");
			if (mi != null)
			{
				object[] tempParameters = new object[2];
				tempParameters[0] = scaleIndex;
				tempParameters[1] = indicatorIndex;
				Object tempResult = mi.Invoke(Target, tempParameters);
				return (string)tempResult;
			}
			throw new Exception("Binding");
		}

		void IGaugeCoreService.CopyIndicatorProperties(object fromIndicator, object toIndicator)
		{
			MethodInfo mi = TargetType.GetMethod("CopyIndicatorProperties");
			if (mi != null)
			{
				object[] tempParameters = new object[2];
				tempParameters[0] = fromIndicator;
				tempParameters[1] = toIndicator;
				mi.Invoke(Target, tempParameters);
			}
			else
			{
				throw new Exception("Binding");
			}
		}

		/// <summary>
		/// Arguments are matched to the target method by position, so the bool must come first and
		/// the collection second.
		/// </summary>
		void IGaugeCoreService.AllowMainObjectRemoval(bool allow, object collection)
		{
			MethodInfo mi = TargetType.GetMethod("AllowMainObjectRemoval");
			if (mi != null)
			{
				object[] tempParameters = new object[2];
				tempParameters[0] = allow;
				tempParameters[1] = collection;
				mi.Invoke(Target, tempParameters);
			}
			else
			{
				throw new Exception("Binding");
			}
		}

    bool IGaugeCoreService.IsIndicator(object obj)
    {
      MethodInfo mi = TargetType.GetMethod("IsIndicator");
      if (mi != null)
      {
        object[] tempParameters = new object[1];
        tempParameters[0] = obj;
        Object tempResult = mi.Invoke(Target, tempParameters);
        return (bool)tempResult;
      }
      throw new Exception("Binding");
    }

    #endregion
  }
}
