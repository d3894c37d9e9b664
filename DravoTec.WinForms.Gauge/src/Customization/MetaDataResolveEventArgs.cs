using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Defines the set of arguments that will be transmitted with a meta data resolve event.
    /// </summary>
    /// <seealso cref="StyleTargetTypes"/>
    /// <seealso cref="OnMetaDataResolveDelegate"/>
    /// <seealso cref="DefaultMetaDataResolveDelegate"/>
    public abstract class MetaDataResolveEventArgs : System.EventArgs
    {
        private readonly IStyle m_style;
        private readonly StyleTargetTypes m_callingTarget;

        /// <summary>
        /// Base for both resolve events; it carries the style and the part of the style that asked
        /// for metadata.
        /// </summary>
        internal MetaDataResolveEventArgs(IStyle style, StyleTargetTypes callingTarget)
        {
            m_style = style;
            m_callingTarget = callingTarget;
        }

        /// <summary>
        /// Gets the style in which the metadata will be used.
        /// </summary>
        public IStyle Style
        {
            get
            {
                return m_style;
            }
        }

        /// <summary>
        /// Gets the subpart of the style in which the metadata will be used.
        /// </summary>
        public StyleTargetTypes CallingTarget
        {
            get
            {
                return m_callingTarget;
            }
        }
    }
}
