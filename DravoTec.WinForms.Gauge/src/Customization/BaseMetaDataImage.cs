using System;
using System.Collections.Generic;
using System.Drawing;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Customization.Loading;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.VectorialEngine;
using DravoTec.WinForms.Gauge.Tree;
using System.Collections;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Embeds basic capabilies to create an <see cref="DravoTec.WinForms.Gauge.VectorialEngine.VectorialImage"/> instance.
    /// </summary>
    internal abstract class BaseMetaDataImage : IDisposable
    {
        private readonly Orientation m_orientation;
        private readonly bool m_usePenBoudingBox;
        private PointF m_center;
        private bool m_isCenterDefined;
        private ArrayList m_subHitZones;

        /// <summary>
        /// Gets the size of the vectorial image.
        /// </summary>
        public abstract SizeF Size { get; }

        internal abstract VectorialImage CreateImage();

        /// <summary>
        /// Initializes a new instance of the BaseMetaDataImage class.
        /// </summary>
        internal BaseMetaDataImage(): this(Orientation.Horizontal, false)
        {
        }

        /// <summary>
        /// Initializes a new instance of the BaseMetaDataImage class.
        /// </summary>
        /// <param name="orientation">The orientation.</param>
        /// <param name="penBoundingBox">Indicates whether the pen bounding box should be used or not.</param>
        internal BaseMetaDataImage(Orientation orientation, bool penBoundingBox)
        {
            // The orientation is validated before it is stored, so an undefined enum value fails
            // at construction.
            AutoEnum.ValidateOrientation(orientation);
            m_orientation = orientation;
            m_usePenBoudingBox = penBoundingBox;
            m_isCenterDefined = false;
        }

        /// <summary>
        /// Initializes a new instance of the BaseMetaDataImage class.
        /// </summary>
        /// <param name="image">The image to copy.</param>
        internal BaseMetaDataImage(BaseMetaDataImage image): this(image.Orientation, image.m_usePenBoudingBox)
        {
            // Hit zones are deep-cloned, so disposing the copy does not dispose the source's
            // paths.
            if(image.m_subHitZones != null)
            {
                m_subHitZones = new ArrayList();
                m_subHitZones.AddRange(image.CloneSubHitTests());
            }
            // The center is copied together with its defined flag, so a copy whose center was
            // never set keeps following the image size.
            m_center = image.m_center;
            m_isCenterDefined = image.m_isCenterDefined;
        }

        internal bool UsePenBoudingBox
        {
          get { return m_usePenBoudingBox; }
        }

        public virtual void Dispose()
        {
            // Disposing only releases the hit zones; the image data itself is not owned here.
            ClearSubHitTests();
        }

        /// <summary>
        /// Adds a sub hit zone.
        /// </summary>
        /// <param name="hitZone">the hitZone to add.</param>
        /// <returns>the position in the internal collection.</returns>
        internal int AddSubHitTest(SubHitTest hitZone)
        {
            if(m_subHitZones == null)
                m_subHitZones = new ArrayList();
            return m_subHitZones.Add(hitZone);
        }

        /// <summary>
        /// Clones the list of sub hit detection.
        /// </summary>
        internal SubHitTest[] CloneSubHitTests()
        {
            // With no zones an empty array is returned, never null.
            if(m_subHitZones == null)
                return new SubHitTest[0];

            ArrayList local = new ArrayList();
            foreach (SubHitTest hit in m_subHitZones)
                local.Add(hit.Clone());

            return (SubHitTest[])local.ToArray(typeof(SubHitTest));
        }

        /// <summary>
        /// Clears the sub hit tests zones.
        /// </summary>
        internal void ClearSubHitTests()
        {
            if(m_subHitZones != null)
            {
                foreach (SubHitTest hitTest in m_subHitZones)
                    hitTest.Dispose();
                // The list is set back to null, so a later AddSubHitTest creates a fresh one and
                // calling this twice is harmless.
                m_subHitZones = null;
            }
        }

        /// <summary>
        /// Gets the orientation of the metadata.
        /// </summary>
        public Orientation Orientation
        {
            get
            {
                return m_orientation;
            }
        }

        /// <summary>
        /// Gets or sets the center of the vectorial image. By default, the center is set to the point
        /// defined by the location divided by two. It can be set to custom value. If not the point is
        /// further adjusted when the pivot point is queried.
        /// </summary>
        [TypeConverter(typeof(PointFTypeConverter))]
        public PointF Center
        {
            get
            {
                if (m_isCenterDefined)
                    return m_center;

                // Until a center is set, it is computed again on each read from the current size;
                // for a 40 by 20 image that gives (20, 10).
                SizeF size = Size;
                return new PointF(size.Width / 2f, size.Height / 2f);
            }
            set
            {
                m_center = value;
                // Once set, the center stays fixed and no longer follows the image size.
                m_isCenterDefined = true;
            }
        }
    }
}
