/*
 * Fits an image's relative dimensions into a box, less a gap on every side, while keeping the
 * aspect ratio. It computes one uniform scale and a translation that places the image's center
 * point so that the image sits centered in the box. The result is applied either as a Matrix or
 * directly as an ImageLeaf's Size and Offset.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge.Tree
{
    internal class ImageLeafCenterer
    {
        private readonly PointF m_translation;
        private readonly float m_scale;

        public ImageLeafCenterer(ImageLeafDimension dimension, SizeF size) : this(dimension, size, 0)
        {
        }

        public ImageLeafCenterer(ImageLeafDimension dimension, SizeF size, float gap)
        {
            size = new SizeF(size.Width - 2 * gap, size.Height - 2 * gap);
            // A box relatively wider than the image is limited by height. The spare width (w −
            // W·s) is split evenly in X; the other branch splits spare height in Y. For example,
            // with W=2, H=1, a 100×20 box and no gap, s=20 and X = 20·WidthLeftToCenter + 30.
            if (size.Width / size.Height >= dimension.RelativeWidth / dimension.RelativeHeight)
            {
                m_scale = size.Height / dimension.RelativeHeight;

                m_translation = new PointF(
                    -(dimension.RelativeWidth * m_scale) / 2 + (dimension.WidthLeftToCenter * m_scale) + ((dimension.RelativeHeight * m_scale) * (size.Width / size.Height)) / 2,
                    -dimension.HeightAboveCenter * m_scale);
            }
            else
            {
                m_scale = size.Width / dimension.RelativeWidth;

                m_translation = new PointF(
                    (dimension.WidthLeftToCenter * m_scale),
                    (dimension.RelativeHeight * m_scale) / 2 - (dimension.HeightAboveCenter * m_scale) - ((dimension.RelativeWidth * m_scale) / 2) * (size.Height / size.Width));
            }
            // Shifts the result into the inner box; the gap is subtracted from Y, matching the
            // sign of the vertical terms above.
            m_translation = new PointF(m_translation.X + gap, m_translation.Y - gap);
        }

        public Matrix CreateTransform()
        {
            Matrix returnMatrix = new Matrix();

            // Matrix methods prepend by default, so a point is scaled first and then translated,
            // matching the Size and Offset set in AdjustImageLeaf.
            returnMatrix.Translate(m_translation.X, m_translation.Y);
            returnMatrix.Scale(m_scale, m_scale);

            return returnMatrix;
        }

        public void AdjustImageLeaf(ImageLeaf leaf)
        {
            leaf.Size = m_scale;
            leaf.Offset = m_translation;
        }

        private PointF Translation
        {
            get
            {
                return m_translation;
            }
        }

        private float Scaling
        {
            get
            {
                return m_scale;
            }
        }
    }
}
