using System;
using DravoTec.WinForms.Gauge.Customization.Loading;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Returned by the PaletteResolveEvent to retrieve the palette color
    /// and mapping collections.
    /// </summary>
    public sealed class PaletteLoadEventArgs : EventArgs
    {
        private readonly Palette m_palette;

        /// <summary>
        /// The palette is stored as given, without a null check.
        /// </summary>
        internal PaletteLoadEventArgs(Palette palette)
        {
            m_palette = palette;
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
