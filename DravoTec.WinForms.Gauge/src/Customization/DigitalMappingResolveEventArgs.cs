using System;
using DravoTec.WinForms.Gauge.Customization.Loading;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Returned by the DigitalMappingResolveEvent to specify the mapping.
    /// </summary>
    public sealed class DigitalMappingResolveEventArgs : EventArgs
    {
        private readonly DigitalMappingType m_type;
        private DigitalMapping m_mapping;

        /// <summary>
        /// The mapping is held by reference, and this class offers no way to replace it.
        /// </summary>
        internal DigitalMappingResolveEventArgs(DigitalMapping mapping, DigitalMappingType type)
        {
            m_type = type;
            m_mapping = mapping;
        }

        /// <summary>
        /// Gets the digital palette.
        /// </summary>
        public DigitalMapping DigitalMapping
        {
            get
            {
                return m_mapping;
            }
        }

        /// <summary>
        /// Gets the digital mapping type.
        /// </summary>
        public DigitalMappingType Type
        {
            get
            {
                return m_type;
            }
        }
    }
}
