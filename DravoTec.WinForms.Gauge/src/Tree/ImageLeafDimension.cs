/*
 * Normalizes a cached image to relative units in which its width is always 2. It exposes the
 * height and the distances from its center point to each edge in those units, along with a matrix
 * that maps image coordinates into that space. Vertical images are treated as rotated a quarter
 * turn, with width and height swapped. Flipping mirrors the center point in both axes. The
 * instance owns its Matrix and must be disposed.
 */
using System;
using DravoTec.WinForms.Gauge.Customization;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge.Tree
{
    internal class ImageLeafDimension : IDisposable
    {
        private SizeF m_imageSize;
        private PointF m_imageCenter;
        /// <summary>
        /// Returned directly by LocalTransform, so it becomes unusable once Dispose runs.
        /// </summary>
        private readonly Matrix m_localTransform;


        public ImageLeafDimension(CachedImage image) : this(image, Flipping.NoFlip)
        {
        }

        public ImageLeafDimension(CachedImage image, Flipping flipping) : this(image, flipping, SymmetricProjection.None)
        {
        }

        public ImageLeafDimension(CachedImage image, Flipping flipping, SymmetricProjection projection)
        {
            m_localTransform = new Matrix();
            ComputeLocalTransform(image, flipping, projection);
        }

        #region IDisposable Members

        public void Dispose()
        {
            m_localTransform.Dispose();
        }

        #endregion

        public Matrix LocalTransform
        {
            get
            {
                return m_localTransform;
            }
        }

        private void ComputeLocalTransform(CachedImage image, Flipping flipping, SymmetricProjection projection)
        {
            m_localTransform.Reset();
            if (image.Orientation == Orientation.Vertical)
            {
                // Swaps the axes of a vertical image; the center (x, y) becomes (height − y, x).
                m_imageSize = new SizeF(image.Size.Height, image.Size.Width);
                m_imageCenter = new PointF(image.Size.Height - image.Center.Y, image.Center.X);
            }
            else
            {
                m_imageSize = image.Size;
                m_imageCenter = image.Center;
            }
            // A flip is a half turn, so the center is mirrored in both axes.
            if (flipping == Flipping.Flip)
            {
                m_imageCenter = new PointF(m_imageSize.Width - m_imageCenter.X, m_imageSize.Height - m_imageCenter.Y);
            }

            // Matrix operations prepend by default, so a point passes through these steps last to
            // first. The image Location is subtracted first, and this scale to a width of 2 is
            // applied last.
            float scale = 2f / m_imageSize.Width;
            m_localTransform.Scale(scale, scale);

            using (Matrix currentMatrix = ShareUtils.CreateInvertedMatrix())
            {
                m_localTransform.Multiply(currentMatrix);
            }

            if (flipping == Flipping.Flip)
            {
                m_localTransform.Rotate(180);
            }
            if (image.Orientation == Orientation.Vertical)
            {
                m_localTransform.Rotate(90f);
                m_localTransform.Translate(-m_imageCenter.Y, -m_imageSize.Width + m_imageCenter.X);
            }
            else
            {
                m_localTransform.Translate(-m_imageCenter.X, -m_imageCenter.Y);
            }
            // Mirrors horizontally about x = m_imageCenter.X by translating there, negating X and
            // translating back.
            if (projection == SymmetricProjection.Vertical)
            {
                m_localTransform.Translate(m_imageCenter.X,0f);


                using (Matrix flipMatrix = new Matrix(-1, 0, 0, 1, 0, 0))
                {
                    m_localTransform.Multiply(flipMatrix);
                }
                m_localTransform.Translate(-m_imageCenter.X, 0f);
            }

            m_localTransform.Translate(-image.Location.X, -image.Location.Y);

        }

        #region Accessors



        /// <summary>
        /// Fixed at 2, so all other values are fractions of it. For example, a 200×50 image
        /// centered at (100, 25) has RelativeHeight 0.5, WidthLeftToCenter 1 and HeightAboveCenter
        /// 0.25.
        /// </summary>
        public float RelativeWidth
        {
            get
            {
                return 2;
            }
        }

        public float RelativeHeight
        {
            get
            {
                return RelativeWidth * m_imageSize.Height / m_imageSize.Width;
            }
        }

        public float HeightBelowCenter
        {
            get
            {
                return (m_imageSize.Height - m_imageCenter.Y) * RelativeHeight / m_imageSize.Height;
            }
        }

        public float HeightAboveCenter
        {
            get
            {
                return m_imageCenter.Y * RelativeHeight / m_imageSize.Height;
            }
        }

        public float WidthLeftToCenter
        {
            get
            {
                return m_imageCenter.X * RelativeWidth / m_imageSize.Width;
            }
        }

        public float WidthRightToCenter
        {
            get
            {
                return (m_imageSize.Width - m_imageCenter.X) * RelativeWidth / m_imageSize.Width;
            }
        }
        #endregion Accessors
    }
}
