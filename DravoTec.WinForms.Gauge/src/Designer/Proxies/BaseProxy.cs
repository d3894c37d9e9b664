/*
 * Gives designer proxies a common base that holds a target object and a type from the same
 * assembly, and a marker attribute that carries a service name for a class. GetPropertyInfo looks
 * up a public property on the stored type by name and throws when none is found.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using System.Drawing.Design;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
  [AttributeUsage(AttributeTargets.Class)]
  internal class ProxyDescriptionAttribute : Attribute
  {
    readonly string m_serviceName;
    public ProxyDescriptionAttribute(string serviceName)
    {
      m_serviceName = serviceName;
    }

    public string ServiceName
    {
      get { return m_serviceName; }
    }
  }

  internal class BaseProxy
  {
    readonly object m_target;
    readonly Type m_targetType;

    protected BaseProxy(object target, Type targetType)
    {
      if (target == null)
      {
        throw new ArgumentNullException("target");
      }

      if (targetType == null)
      {
        throw new ArgumentNullException("targetType");
      }

      // Only the assemblies are compared, so the target may be of any type from the assembly that
      // defines targetType.
      if (targetType.Assembly != target.GetType().Assembly)
      {
        throw new ArgumentException("The type and the target are in two different assemblies.");
      }

      m_targetType = targetType;
      m_target = target;
    }

    public object Target
    {
      get { return m_target; }
    }

    public Type TargetType
    {
      get { return m_targetType; }
    }

    protected PropertyInfo GetPropertyInfo(string name)
    {
      // The lookup goes against TargetType, not the runtime type of Target.
      PropertyInfo pi = TargetType.GetProperty(name);

      if (pi == null)
      {
        throw new Exception("Binding not found.");
      }

      return pi;
    }
  }
}
