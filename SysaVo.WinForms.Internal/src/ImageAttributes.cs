/*
 * Wraps a GDI+ ImageAttributes so callers can set a color matrix, wrap mode, color key and remap
 * table through one object. It also keeps the last color matrix it was given, which can be read
 * back through Matrix. The wrapped instance is created in the constructor and released by Dispose.
 */
namespace SysaVo.WinForms.Internal
{
	using System;
	using System.Drawing;
	using System.Drawing.Drawing2D;
    using System.Drawing.Imaging;
    
    public sealed class ImageAttributes : IDisposable
    {
        private System.Drawing.Imaging.ImageAttributes attrs;
        /// <summary>
        /// Set only by SetColorMatrix, and null until the first call.
        /// </summary>
        private ColorMatrix matrix;

        public ImageAttributes()
        {
            attrs = new System.Drawing.Imaging.ImageAttributes();
        }

        public System.Drawing.Imaging.ImageAttributes Attributes
        {
            get { return attrs; }
        }

        public ColorMatrix Matrix
        {
            get { return matrix; }
        }

        public void SetColorMatrix(ColorMatrix matrix, ColorMatrixFlag flags, ColorAdjustType type)
        {
            attrs.SetColorMatrix(matrix, flags, type);
            this.matrix = matrix;
        }

        public void SetWrapMode(WrapMode mode)
        {
            attrs.SetWrapMode(mode);
        }

        public void SetColorKey(Color colorLow, Color colorHigh)
        {
            attrs.SetColorKey(colorLow, colorHigh);
        }

        public void SetRemapTable(ColorMap[] map)
        {
            attrs.SetRemapTable(map);
        }

        public void Dispose()
        {
            attrs.Dispose();
        }
    }
}
