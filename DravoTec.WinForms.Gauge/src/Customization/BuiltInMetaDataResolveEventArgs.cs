using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Retrieval of the built-in MetaData instance for which the resolve has been request.
    /// </summary>
    /// <seealso cref="StyleTargetTypes"/>
    /// <seealso cref="OnMetaDataResolveDelegate"/>
    /// <seealso cref="DefaultMetaDataResolveDelegate"/>
    public sealed class BuiltInMetaDataResolveEventArgs : MetaDataResolveEventArgs
    {
        private readonly IMetaData m_defaultMetadata;

        /// <summary>
        /// Exposes the built-in metadata as is, without cloning it.
        /// </summary>
        internal BuiltInMetaDataResolveEventArgs(IStyle style, StyleTargetTypes target, IMetaData defaultMetadata)
            : base(style, target)
        {
            m_defaultMetadata = defaultMetadata;
        }

        /// <summary>
        /// Gets the built-in metadata.
        /// </summary>
        public IMetaData MetaData
        {
            get
            {
                return m_defaultMetadata;
            }
        }
    }
}
