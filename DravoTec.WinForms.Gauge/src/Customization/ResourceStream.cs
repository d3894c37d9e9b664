/*
 * Keeps the whole content of a stream as a string. Each GetStream call then re-encodes that text
 * with the current Encoding into a new MemoryStream, and the serialization type is always reported
 * as None.
 */
using System;
using System.Text;
using System.IO;

namespace DravoTec.WinForms.Gauge.Customization
{
    internal class ResourceStream : Resource
    {
        private readonly string m_content;
        public ResourceStream(Stream stream, ResourceType type): base(type)
        {
            if(stream == null)
                throw new ArgumentNullException("stream");

            if(!stream.CanRead)
                throw new ArgumentException("The stream needs to be readable.", "stream");

            // Disposing the reader also closes the caller's stream, so that stream cannot be read
            // again afterwards.
            using(StreamReader reader = new StreamReader(stream))
                m_content = reader.ReadToEnd();
        }

        public override Stream GetStream(out ResourceSerializationType serializationType, bool noResolveException)
        {
            serializationType = ResourceSerializationType.None;

            return new MemoryStream(Encoding.GetBytes(m_content));
        }
    }
}
