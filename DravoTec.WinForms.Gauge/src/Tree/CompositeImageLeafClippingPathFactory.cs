/*
 * Turns the composite layout into a GraphicsPath for clipping. It lays out a temporary
 * CompositeImageLeaf with a configuration shrunk by a border on every side and with pixel-edge
 * clipping turned off. It then collects each resulting image leaf's BorderClipping mask,
 * transformed to its placed position. Where a leaf was cut, the mask is reduced to the rectangle
 * where the mask bounds and the cut overlap.
 */
using DravoTec.WinForms.Gauge.Customization;
using System.Drawing.Drawing2D;
using System.Drawing;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge.Tree
{

    internal class CompositeImageLeafClippingPathFactory
    {
        /// <summary>
        /// Wraps the caller's configuration and moves it inwards by Thickness·borderRatio on each
        /// side; all other settings pass through unchanged.
        /// </summary>
        private class CompositeImageClippingConfiguration : ICompositeImageConfiguration
        {
            private float m_borderRatio;
            private ICompositeImageConfiguration m_innerConfig;

            public CompositeImageClippingConfiguration(float borderRatio, ICompositeImageConfiguration innerConfig)
            {
                m_borderRatio = borderRatio;
                m_innerConfig = innerConfig;
            }

            private float Border
            {
                get
                {
                    return m_innerConfig.Thickness * m_borderRatio;
                }
            }


            #region ICompositeImageConfiguration Members

            float ICompositeImageConfiguration.Thickness
            {
                // Thickness loses the border twice, top and bottom; a ratio above 0.5 makes it
                // negative.
                get { return m_innerConfig.Thickness - Border * 2; }
            }

            float ICompositeImageConfiguration.RightPosition
            {
                get { return m_innerConfig.RightPosition - Border; }
            }

            float ICompositeImageConfiguration.LeftPosition
            {
                get { return m_innerConfig.LeftPosition + Border; }
            }

            bool ICompositeImageConfiguration.UseLeft
            {
                get { return m_innerConfig.UseLeft; }
            }

            bool ICompositeImageConfiguration.UseRight
            {
                get { return m_innerConfig.UseRight; }
            }

            Flipping ICompositeImageConfiguration.Flipping
            {
                get { return m_innerConfig.Flipping; }
            }

            bool ICompositeImageConfiguration.ClippingFromLeft
            {
                get { return m_innerConfig.ClippingFromLeft; }
            }

            FillerCoverage ICompositeImageConfiguration.Coverage
            {
                get { return m_innerConfig.Coverage; }
            }

            #endregion
        }

        private ICompositeImageConfiguration m_innerConfig;
        private MetaDataComposite m_composite;

        public CompositeImageLeafClippingPathFactory(MetaDataComposite composite, ICompositeImageConfiguration config)
        {
            m_composite = composite;
            m_innerConfig = config;
        }

        /// <summary>
        /// Returns a new path owned by the caller. A leaf without exactly one BorderClipping mask
        /// raises InvalidOperationException.
        /// </summary>
        public GraphicsPath CreateClippingPath(float borderRatio, UpdateEventArgs e)
        {
            CompositeImageLeaf leaf = new CompositeImageLeaf(null, null, m_composite, new CompositeImageClippingConfiguration(borderRatio, m_innerConfig));
            // With zero pixel length, pieces neither overlap nor get edge trims. The
            // solid-rectangle fallback happens only for a negative shrunk thickness, and that
            // non-image leaf adds nothing to the path.
            leaf.ClippedEdgesEnabled = false;
            
            leaf.OnUpdate(e);

            GraphicsPath returnPath = new GraphicsPath();

            foreach (GraphicalTreeItem item in leaf.Items)
            {
                if (item is ImageLeaf)
                {
                    ImageLeaf imageLeaf = (ImageLeaf)item;

                    GraphicsPath[] clippingPaths = imageLeaf.GetHitTestPaths(MaskTypes.BorderClipping);

                    if (clippingPaths.Length != 1)
                    {
                        throw new System.InvalidOperationException(string.Format("The image needs to have one and only BorderClipping mask. Current Count: {0}", clippingPaths.Length));
                    }

                    GraphicsPath imageClip = null;
                    // A cut leaf loses its mask's exact shape: only the intersection of the two
                    // bounding rectangles is used, and it is empty if they do not overlap.
                    if (imageLeaf.Clipping != null && imageLeaf.Clipping.Type == TreeItemClippingType.Clipping)
                    {
                        RectangleF imageClipРectangle = imageLeaf.Clipping.Path.GetBounds();
                        RectangleF borderClipRectangle = clippingPaths[0].GetBounds();
                        imageClipРectangle.Intersect(borderClipRectangle);

                        imageClip = new GraphicsPath();
                        imageClip.AddRectangle(imageClipРectangle);
                    }
                    else
                    {
                        imageClip = clippingPaths[0];
                    }

                    // Cloned so that transforming the path cannot alter the mask path or the clip
                    // rectangle it came from.
                    GraphicsPath clippedPath = (GraphicsPath)imageClip.Clone();
                    System.Drawing.Drawing2D.Matrix transform = new System.Drawing.Drawing2D.Matrix();
                    imageLeaf.ComputeTransform(transform);
                    clippedPath.Transform(transform);
                    returnPath.AddPath(clippedPath, false);
                }
            }


            return returnPath;
        }


        
    }
}
