using System;
using System.IO;
using DravoTec.WinForms.Gauge.VectorialEngine;
using DravoTec.WinForms.Gauge.Customization.Loading;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Returned by the VectorialImageResolveEvent to specify a new vectorial image.
    /// </summary>
    public sealed class VectorialImageResolveEventArgs : EventArgs
    {
        private readonly string m_name;
        private readonly VectorialImageLoader m_loader;
        private VectorialImageState m_imageState;

        /// <summary>
        /// The image state starts null, which means no replacement image was supplied.
        /// </summary>
        internal VectorialImageResolveEventArgs(string name, VectorialImageLoader loader)
        {
            m_name = name;
            m_loader = loader;
            m_imageState = null;
        }

        /// <summary>
        /// Loads the image.
        /// </summary>
        /// <param name="imageBinaryContent">The image binary content.</param>
        /// <exception cref="System.ArgumentNullException">The content is null.</exception>
        public void LoadImage(byte[] imageBinaryContent)
        {
            // Only the byte overload checks for null; a null stream passed to the other overload
            // is rejected by ResourceStream.
            if (imageBinaryContent == null)
                throw new ArgumentNullException("imageBinaryContent");

            // The memory stream is disposed once the content has been read into a ResourceStream.
            using (MemoryStream stream = new MemoryStream(imageBinaryContent))
                LoadImage(stream);
        }

        /// <summary>
        /// Loads the image.
        /// </summary>
        /// <param name="imageStream">The image input stream.</param>
        /// <exception cref="System.ArgumentNullException">The stream is null.</exception>
        public void LoadImage(Stream imageStream)
        {
            // Calling LoadImage again disposes the earlier image state first, so only the last
            // image loaded is kept.
            if (m_imageState != null)
                m_imageState.Dispose();

            //Create the resource for the loader.
            m_imageState = (VectorialImageState)m_loader.Load(new ResourceStream(imageStream, ResourceType.Svg));
        }

        internal VectorialImageState ImageState
        {
            get 
            {
                return m_imageState;
            }
        }

        /// <summary>
        /// Gets the name of the vectorial image.
        /// </summary>
        public string Name
        {
            get
            {
                return m_name;
            }
        }
    }
}
