/*
 * Names the license resource of a class, either as a given string or as the simple name of a given
 * type; ResourceName returns an empty string instead of null.
 */
using System;

namespace SysaVo.WinForms.Internal
{
    [AttributeUsage(AttributeTargets.Class)]
    internal sealed class EldevexLicenseAttribute : Attribute
    {
        // Fields
        private readonly string m_resourceName;

        // Methods
        public EldevexLicenseAttribute(Type type)
            : this((type == null) ? null : type.Name)
        {
        }

        public EldevexLicenseAttribute(string resourceName)
        {
            this.m_resourceName = resourceName;
        }

        public string ResourceName
        {
            get
            {
                return (this.m_resourceName ?? string.Empty);
            }
        }
    }
}
