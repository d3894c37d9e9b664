using System;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Returned with the VectorialImageLoadEvent.
    /// </summary>
    public sealed class VectorialImageLoadEventArgs : EventArgs
    {
        private readonly string m_name;

        /// <summary>
        /// Holds only the image name; the stored name is returned without any check.
        /// </summary>
        internal VectorialImageLoadEventArgs(string name)
        {
            m_name = name;
        }

        /// <summary>
        /// Gets the name of the image.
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
