using System;
using System.IO;
using DravoTec.WinForms.Gauge.Customization.Loading;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Returned by the PaletteResolveEvent to specify the palette color and mapping collections.
    /// </summary>
    public sealed class PaletteResolveEventArgs : EventArgs
    {
        private readonly Palette m_palette;
        private PaletteColorCollection m_colors;
        private PaletteMappingCollection m_mappings;

        /// <summary>
        /// The color and mapping collections stay null until LoadPaletteFromStream is called.
        /// </summary>
        internal PaletteResolveEventArgs(Palette palette)
        {
            m_palette = palette;
        }

        internal PaletteMappingCollection PaletteMappings
        {
            get
            {
                return m_mappings;
            }
        }

        internal PaletteColorCollection PaletteColors
        {
            get
            {
                return m_colors;
            }
        }

        /// <summary>
        /// Loads palette from the specified streams.
        /// </summary>
        /// <param name="colorStream">The stream on the palette color file.</param>
        /// <param name="mappingStream">The stream on the palette mapping file.</param>
        public void LoadPaletteFromStream(Stream colorStream, Stream mappingStream)
        {
            //Load the color
            PaletteColorLoader loader = new PaletteColorLoader();
            // Colors are loaded first; if this load throws, the mappings are never read and keep
            // their earlier value.
            m_colors = (PaletteColorCollection)loader.Load(new ResourceStream(colorStream, ResourceType.PaletteColor));

            //Load the mapping
            PaletteMappingLoader mappingLoader = new PaletteMappingLoader();
            // Both streams are read fully and closed through ResourceStream, so the caller cannot
            // reuse them afterwards.
            m_mappings = (PaletteMappingCollection)mappingLoader.Load(new ResourceStream(mappingStream, ResourceType.PaletteMapping));
        }

        /// <summary>
        /// Gets the palette.
        /// </summary>
        public Palette Palette
        {
            get
            {
                return m_palette;
            }
        }
    }
}
