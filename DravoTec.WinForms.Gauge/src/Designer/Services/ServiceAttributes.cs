using System;

namespace DravoTec.WinForms.Gauge.Designer.Services
{
    /// <summary>
    /// If taken in input a service with this attribute, the service will be
    /// loaded into the core of the gauge, otherwise it will be stored in the
    /// Services array.
    /// </summary>
    [AttributeUsage(AttributeTargets.Interface)]
    internal class ServiceCoreAttribute : Attribute
    {
        /// <summary>
        /// The flag is fixed when the attribute is applied and exposed read-only through IsCore.
        /// </summary>
        public ServiceCoreAttribute(bool core)
        {
            m_core = core;
        }

        private readonly bool m_core;
        public bool IsCore
        {
            get
            {
                return m_core;
            }
        }
    }

    /// <summary>
    /// A service not directly required from a gauge, but available, if needed for
    /// the building of the Gauge.
    /// </summary>
    [AttributeUsage(AttributeTargets.Interface)]
    internal class ServiceDescriptionAttribute : Attribute
    {
        /// <summary>
        /// The description is fixed when the attribute is applied. Core, Design, WebForms and
        /// WinForms each test it against a different member, so at most one of them is true for a
        /// given attribute.
        /// </summary>
        public ServiceDescriptionAttribute(ServiceDescriptionType description)
        {
            m_description = description;
        }

        private readonly ServiceDescriptionType m_description;
        /// <summary>
        /// Get the service description.
        /// </summary>
        public ServiceDescriptionType Description
        {
            get
            {
                return m_description;
            }
        }

        /// <summary>
        /// Determines if the service description refers to a core service.
        /// </summary>
        public bool Core
        {
            get
            {
                return (Description == ServiceDescriptionType.Core);
            }
        }

        /// <summary>
        /// Determines if the service description refers to a service requested
        /// by the design component.
        /// </summary>
        public bool Design
        {
            get
            {
                return (Description == ServiceDescriptionType.Design);
            }
        }

        /// <summary>
        /// Determines if the service description for WebForms gauges. This way
        /// it is possible to change a service implementation related to the
        /// gauge type.
        /// </summary>
        public bool WebForms
        {
            get
            {
                return (Description == ServiceDescriptionType.WebForms);
            }
        }

        /// <summary>
        /// Determines if the service description for WinForms gauges. This way
        /// it is possible to change a service implementation related to the
        /// gauge type.
        /// </summary>
        public bool WinForms
        {
            get
            {
                return (Description == ServiceDescriptionType.WinForms);
            }
        }
    }
}
