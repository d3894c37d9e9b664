#if CF
using System.Windows.Forms;
#else
#endif

using System.Reflection;
using System.Diagnostics;
using System.ComponentModel;
using SysaVo.WinForms.Internal;
using System.Diagnostics.CodeAnalysis;

namespace DravoTec.WinForms.Gauge.VectorialEngine
{
    [Obfuscation(Exclude=false)]
    internal struct VectorialOpacity
    {
        public static VectorialOpacity FullOpacity = new VectorialOpacity(1.0f);

        public static VectorialOpacity FromByteTransparency(byte transparency)
        {
            return new VectorialOpacity(((float) transparency) / 255);
        }

        public VectorialOpacity(float opacity)
        {
            m_opacity = opacity;
        }

        [System.ComponentModel.DefaultValue(0f)]
        public float Value
        {
            [DebuggerStepThrough]
            get { return m_opacity; }
        }

        public byte AlphaTransparency
        {
            get { return (byte) (m_opacity * 255); }
        }

        public void Combine(VectorialOpacity opacity)
        {
            m_opacity *= opacity.Value;
        }

        public static explicit operator float(VectorialOpacity opacity)
        {
            return opacity.Value;
        }

        private float m_opacity;
    }
}
