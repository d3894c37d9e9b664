/*
 * An XML resolver whose GetEntity returns the same empty MemoryStream for every URI, so any
 * external entity resolves to no content; credentials set on it are discarded.
 */
namespace DravoTec.WinForms.Gauge.VectorialEngine.Readers
{
	using System;
	using System.Xml;
	using System.IO;

	class EmptyXmlResolver : XmlResolver
	{
		Stream m_stream;
		public EmptyXmlResolver() : base()
		{
			m_stream = new MemoryStream();
		}

		public override System.Net.ICredentials Credentials
		{
			set {}
		}

		public override object GetEntity(Uri absoluteUri, string role, Type ofObjectToReturn)
		{
			return m_stream;
		}

		public override Uri ResolveUri(Uri baseUri, string relativeUri)
		{
			// We haven't overridden this, just return the base implementation
			return base.ResolveUri(baseUri, relativeUri);
		}
	}
}
