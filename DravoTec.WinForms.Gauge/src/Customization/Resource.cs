using System;
using System.Text;
using System.IO;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Base for every source of loadable data; subclasses decide where the bytes come from, and
    /// this class holds the resource type and the text encoding.
    /// </summary>
    internal abstract class Resource
    {
        /// <summary>
        /// Gets an input stream on the resource data.
        /// </summary>
        /// <param name="serializationType">Returns the serialization type of the stream.</param>
        /// <param name="noResolveException">Prevents exception generation.</param>
        /// <returns>An input stream on the resource.</returns>
        public abstract Stream GetStream(out ResourceSerializationType serializationType, bool noResolveException);

        internal Resource(ResourceType resourceType)
        {
            m_type = resourceType;
            // UTF-8 is the default until a caller sets another encoding; the stream subclass uses
            // it to turn its stored text back into bytes.
            m_encoding = Encoding.UTF8;
        }

        private readonly ResourceType m_type;
        public ResourceType ResourceType { get { return m_type; } }

        /// <summary>
        /// Gets an input stream on the resource data.
        /// </summary>
        /// <param name="serializationType">Returns the serialization type of the stream.</param>
        /// <returns>An input stream on the resource.</returns>
        public Stream GetStream(out ResourceSerializationType serializationType)
        {
            // Passes false, so this overload throws when a subclass reports the resource as not
            // found instead of returning null.
            return GetStream(out serializationType, false);
        }

        private Encoding m_encoding;
        /// <summary>
        /// Gets or sets the encoding for a svg resource.
        /// </summary>
        /// <exception cref="System.ArgumentNullException">The value is null.</exception>
        public Encoding Encoding
        {
            get 
            {
                return m_encoding;
            }
            set
            {
                // Null is refused so that subclasses can always call the encoding without checking
                // it first.
                if(value == null)
                    throw new ArgumentNullException();
                m_encoding = value;
            }
        }
    }
}
