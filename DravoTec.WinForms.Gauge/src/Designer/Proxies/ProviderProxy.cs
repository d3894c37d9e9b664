/*
 * Links gauge service interfaces to objects whose interfaces may be different types with the same
 * simple names, using reflection only. The constructor finds the edited object's
 * provider-container interface by name, calls its GetProvider, and wraps the result. GetService
 * and GetParametrizedService forward to that wrapped provider. CreateForeignService then wraps
 * each returned service in the local class whose ProxyDescriptionAttribute names that service. A
 * static instance, built once from a type loaded out of the designer assembly, serves as the
 * shared designer provider.
 */
using System;
using System.Collections;
using System.Reflection;

namespace DravoTec.WinForms.Gauge.Designer.Proxies
{
    public class ProviderProxy : Services.IGaugeServiceProvider
    {
        private readonly object m_editedObject;
        private readonly Services.IGaugeServiceProvider m_provider;
        /// <summary>
        /// Stays null until a designer provider is built, so a failed attempt is retried on the
        /// next access.
        /// </summary>
        private static ProviderProxy s_designerProvider;

        public static Services.IGaugeServiceProvider CurrentDesignerProvider
        {
            get
            {
                if (s_designerProvider == null)
                {
                    Assembly designerAssembly = null;
                    try
                    {
                        designerAssembly = ShareUtils.GetDesignerAssembly();
                        Type serviceProviderType = designerAssembly.GetType("DravoTec.Designer.Gauge.Services.DesignerServiceProvider");
                        ConstructorInfo cinfo = serviceProviderType.GetConstructor(new Type[0]);
                        object designerProvider = cinfo.Invoke(new object[0]);
                        s_designerProvider = new ProviderProxy(designerProvider);
                    }
                    catch (Exception)
                    {
                        // Any failure while loading the assembly, finding the type or running its
                        // constructor returns null without caching anything.
                        return null;
                    }
                }
                return s_designerProvider;
            }
        }

        public ProviderProxy(object editedObject)
        {
            if (editedObject == null)
                throw new ArgumentNullException();
            // Only the underlying object may be wrapped, never another ProviderProxy.
            if (editedObject is ProviderProxy)
                throw new ArgumentException("The object is a proxy provider!");
            m_editedObject = ShareUtils.ProcessContextInstance(editedObject);
            //
            Type localProviderContainerInterface = typeof(Services.IGaugeServiceProviderContainer);
            Type foreignProviderContainerInterface = GetForeignType(m_editedObject, localProviderContainerInterface);
            // The object cannot be cast to the local interface, so GetProvider is reached through
            // the same-named interface's MethodInfo.
            MethodInfo getProviderMethod = foreignProviderContainerInterface.GetMethod("GetProvider");
            // object of the provider (data service provider)
            object foreignProviderContainer = getProviderMethod.Invoke(m_editedObject, new object[0]);
            // A null container leaves m_provider null, and then both service getters return null.
            if (foreignProviderContainer != null)
                m_provider = new ProxyGaugeServiceProvider(foreignProviderContainer, GetForeignType(foreignProviderContainer, typeof(Services.IGaugeServiceProvider)));
        }
        public object EditedObject
        {
            get
            {
                return m_editedObject;
            }
        }
        private static object CreateForeignService(Type serviceType, object foreignService)
        {
            Type proxyClassType = null;
            // Scans every type in this assembly, and the first one whose
            // ProxyDescriptionAttribute.ServiceName equals the service's simple name wins; if none
            // matches, proxyClassType stays null and the GetConstructor call below fails.
            foreach (Type type in typeof(ProviderProxy).Assembly.GetTypes())
            {
                object[] attributes = type.GetCustomAttributes(typeof(ProxyDescriptionAttribute), false);
                if (attributes.Length != 0)
                {
                    ProxyDescriptionAttribute att = (attributes[0] as ProxyDescriptionAttribute);
                    if (att.ServiceName == serviceType.Name)
                    {
                        proxyClassType = type;
                        break;
                    }
                }
            }
            // Each proxy class must have a constructor taking (object, Type), which receives the
            // foreign service and its interface of the same name as serviceType.
            ConstructorInfo constructorInfo = proxyClassType.GetConstructor(new Type[] { typeof(object), typeof(Type) });
            object parameter = constructorInfo.Invoke(new object[] { foreignService, GetForeignType(foreignService, serviceType) });
            return parameter;
        }
        public object GetService(Type serviceType)
        {
            if (m_provider != null)
            {
                // A null result from the wrapped provider is passed on as null rather than
                // wrapped.
                object foreignService = m_provider.GetService(serviceType);
                if (foreignService != null)
                    return CreateForeignService(serviceType, foreignService);
            }
            return null;
        }
        public object GetParametrizedService(Type serviceType, object parameters)
        {
            if (m_provider != null)
            {
                object foreignService = m_provider.GetParametrizedService(serviceType, parameters);
                if (foreignService != null)
                    return CreateForeignService(serviceType, foreignService);
            }
            return null;
        }
        public Assembly CoreAssembly
        {
            get
            {
                return m_provider.CoreAssembly;
            }
        }

        //This method expects that there is excatly one interface with the same name as another type in order to work correctly
        private static Type GetForeignType(object obj, Type localType)
        {
            // Matching is by simple name only; no match or more than one match throws
            // ArgumentException.
            Type[] interfaces = ShareUtils.FindInterfacesWithSameName(obj.GetType(), localType.Name);
            if (interfaces.Length == 0)
            {
                throw new ArgumentException(String.Format("{0} does not support \"{1}\".", obj.GetType(), localType.Name));
            }
            else if (interfaces.Length > 1)
            {
                throw new ArgumentException(String.Format("{0} does support interfaces (\"{1}\") with the same name.", obj.GetType().Name, localType.Name));
            }
            return interfaces[0];
        }

        public static object CreateAttributeProxy(IEnumerable attributes, Type serviceType)
        {
            ArrayList list = new ArrayList();
            // Each element is cast to Attribute, so a non-attribute element throws
            // InvalidCastException.
            foreach(Attribute att in attributes)
                list.Add(att);
            return CreateAttributeProxy((Attribute[])list.ToArray(typeof(Attribute)), serviceType);
        }

        private static object CreateAttributeProxy(Attribute[] attributes, Type serviceType)
        {
            object foundAttribute = null;
            foreach (Attribute att in attributes)
            {
                // Substring(1) drops the service name's first character, so a service type named
                // IRange matches the first attribute whose type name ends with "Range", such as
                // GaugeRange.
                if (att.GetType().Name.EndsWith(serviceType.Name.Substring(1)))
                {
                    foundAttribute = att;
                    break;
                }
            }
            // No matching attribute gives null instead of a proxy.
            if (foundAttribute == null)
                return null;
            return CreateForeignService(serviceType, foundAttribute); 
        }
    }
}
