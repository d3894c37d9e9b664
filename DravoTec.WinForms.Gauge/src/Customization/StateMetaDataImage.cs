using System.Drawing;
using DravoTec.WinForms.Gauge.Customization.Loading;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Wraps an image state that is already loaded instead of looking one up by name.
    /// </summary>
    internal class StateMetaDataImage : BaseMetaDataImage
    {
        private readonly VectorialImageState m_state;

        /// <summary>
        /// Initializes a new instance of the StateMetaDataImage class.
        /// </summary>
        /// <param name="state">The vectorial image state associated with the image.</param>
        public StateMetaDataImage(VectorialImageState state)
        {
            // The state is held by reference and is not disposed by this class.
            m_state = state;
        }

        /// <summary>
        /// Gets the size of the vectorial image.
        /// </summary>
        public override SizeF Size
        {
            get
            {
                return m_state.Size;
            }
        }

        internal override VectorialImage CreateImage()
        {
            return m_state.Create(UsePenBoudingBox);
        }
    }
}
