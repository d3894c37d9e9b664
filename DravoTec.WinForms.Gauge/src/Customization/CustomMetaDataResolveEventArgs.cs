using System;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Implements the arguments for the "modify" call event.
    /// </summary>
    /// <seealso cref="StyleTargetTypes"/>
    /// <seealso cref="OnMetaDataResolveDelegate"/>
    /// <seealso cref="DefaultMetaDataResolveDelegate"/>
    public sealed class CustomMetaDataResolveEventArgs : MetaDataResolveEventArgs
    {
        private readonly Type m_metaDataType;
        private IMetaData m_metadata;

        /// <summary>
        /// A null metadata type turns off the type check in the MetaData setter.
        /// </summary>
        internal CustomMetaDataResolveEventArgs(IStyle style, StyleTargetTypes callingTarget, Type metaDataType)
            : base(style, callingTarget)
        {
            m_metaDataType = metaDataType;
        }

        /// <summary>
        /// Retrieve the type of MetaData that should be provided.
        /// </summary>
        public Type MetaDataType
        {
            get
            {
                return m_metaDataType;
            }
        }

        /// <summary>
        /// Provide the IMetaData to use for the call.
        /// </summary>
        /// <exception cref="System.ArgumentNullException">The value to set is null.</exception>
        /// <exception cref="System.ArgumentException">The type of the assigned metadata does not match <see cref="MetaDataType"/>.</exception>
        public IMetaData MetaData
        {
            get
            {
                return m_metadata;
            }
            set
            {
                if(value == null)
                    throw new ArgumentNullException();
                // Subclasses of the requested type are accepted as well as the exact type.
                if(MetaDataType != null && !MetaDataType.IsAssignableFrom(value.GetType()))
                    throw new ArgumentException(
                        string.Format("The type of the meta data does not match \"{0}\".", MetaDataType));
                // A clone is stored, so the handler can go on changing its own instance without
                // affecting the one in use.
                m_metadata = (IMetaData)value.Clone();
            }
        }
    }
}
