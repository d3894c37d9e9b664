using System;
using System.Drawing;

namespace DravoTec.WinForms.Gauge {
    /// <summary>
    /// A colour in hue, saturation and brightness form. All three components use a 0 to 255
    /// scale, so a brightness of 153 is 60% of full brightness. Brightness is the largest of the
    /// red, green and blue components.
    /// </summary>
    internal struct HSBColor {
        #region Constructor
        /// <summary>
        /// Creates a colour from its hue, saturation and brightness, each from 0 to 255.
        /// </summary>
        public HSBColor(float h, float s, float b) {
            m_h = h;
            m_s = s;
            m_b = b;
        }
        #endregion

        #region Properties
        /// <summary>
        /// Gets the hue, from 0 to 255 (255 is a full turn of 360 degrees).
        /// </summary>
        public float H {
            get { return m_h; }
        }

        /// <summary>
        /// Gets the saturation, from 0 (grey) to 255 (pure hue).
        /// </summary>
        public float S {
            get { return m_s; }
        }

        /// <summary>
        /// Gets the brightness, from 0 (black) to 255.
        /// </summary>
        public float B {
            get { return m_b; }
        }

        /// <summary>
        /// Gets the opaque RGB colour with these components.
        /// </summary>
        public Color Color {
            get {
                float value = m_b;
                if (m_s == 0)
                    return Color.FromArgb(ToByte(value), ToByte(value), ToByte(value));

                // Six sectors of 60 degrees each; sector is the integer part, f the part within it.
                float hue = (m_h / 255F * 360F) % 360F;
                if (hue < 0)
                    hue += 360F;
                float sectorPos = hue / 60F;
                int sector = (int)Math.Floor(sectorPos);
                float f = sectorPos - sector;
                float s = m_s / 255F;
                float p = value * (1F - s);
                float q = value * (1F - s * f);
                float t = value * (1F - s * (1F - f));

                switch (sector) {
                    case 0: return Color.FromArgb(ToByte(value), ToByte(t), ToByte(p));
                    case 1: return Color.FromArgb(ToByte(q), ToByte(value), ToByte(p));
                    case 2: return Color.FromArgb(ToByte(p), ToByte(value), ToByte(t));
                    case 3: return Color.FromArgb(ToByte(p), ToByte(q), ToByte(value));
                    case 4: return Color.FromArgb(ToByte(t), ToByte(p), ToByte(value));
                    default: return Color.FromArgb(ToByte(value), ToByte(p), ToByte(q));
                }
            }
        }
        #endregion

        #region Implementation
        /// <summary>
        /// Gets the hue, saturation and brightness of an RGB colour. Alpha is not kept.
        /// </summary>
        public static HSBColor FromColor(Color color) {
            int max = Math.Max(color.R, Math.Max(color.G, color.B));
            int min = Math.Min(color.R, Math.Min(color.G, color.B));
            float delta = max - min;

            float s = max == 0 ? 0F : delta / max * 255F;
            float h = 0F;
            if (delta != 0) {
                // Hue in degrees first, then on the 0 to 255 scale.
                if (color.R == max)
                    h = (color.G - color.B) / delta;
                else if (color.G == max)
                    h = 2F + (color.B - color.R) / delta;
                else
                    h = 4F + (color.R - color.G) / delta;
                h *= 60F;
                if (h < 0)
                    h += 360F;
                h = h / 360F * 255F;
            }
            return new HSBColor(h, s, max);
        }

        static int ToByte(float component) {
            return (int)Math.Round(Math.Max(0F, Math.Min(255F, component)));
        }
        #endregion

        #region Fields
        private readonly float m_h;
        private readonly float m_s;
        private readonly float m_b;
        #endregion
    }
}
