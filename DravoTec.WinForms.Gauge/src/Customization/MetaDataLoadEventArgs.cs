using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Returned by the LoadMetaDataEvent to retrieve the MetaData.
    /// </summary>
    public sealed class MetaDataLoadEventArgs : System.EventArgs
    {
        private readonly IStyle m_style;
        private IMetaData m_metaData;

        /// <summary>
        /// Holds the original metadata; handlers only ever see clones of it.
        /// </summary>
        internal MetaDataLoadEventArgs(IStyle style, IMetaData metaData)
        {
            m_style = style;
            m_metaData = metaData;
        }

        /// <summary>
        /// Gets the cloned MetaData instance.
        /// </summary>
        public IMetaData ClonedMetaData
        {
            get
            {
                // Each read makes a new clone, so handler edits never reach the stored metadata
                // and two reads give two separate objects.
                return (IMetaData)m_metaData.Clone();
            }
        }

        /// <summary>
        /// Gets the style in which this metadata is to be used.
        /// </summary>
        public IStyle Style
        {
            get
            {
                return m_style;
            }
        }
    }
}
