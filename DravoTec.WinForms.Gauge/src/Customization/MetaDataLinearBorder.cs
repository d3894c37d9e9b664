using System;
using System.Drawing;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Designer;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Describes the border for any gauge with a linear scale.
    /// </summary>
    public sealed class MetaDataLinearBorder : MetaDataComposite, IMetaDataBorder
    {
        /// <summary>
        /// Defines the ratio of the maximum thickness of the border over the minimum measure of the gauge.
        /// </summary>
        public const float DefaultMaxRatioBetweenThicknessAndLength = 0.6f;

        private SizeF m_userClippingEdge;
        private PointF m_defaultAnnotationLocation;
        private float m_maxRatioBetweenThicknessAndLength = DefaultMaxRatioBetweenThicknessAndLength;

        /// <summary>
        /// Initializes a new instance of the MetaDataLinearBorder class.
        /// </summary>
        /// <param name="leftLocation">The location of the left image of the border.</param>
        /// <param name="centerLocation">The location of the center image of the border.</param>
        /// <param name="rightLocation">The location of the right image of the border.</param>
        /// <param name="projection">The image to use for symmetric projection.</param>
        /// <exception cref="System.ArgumentException">
        /// <br>The <paramref name="leftLocation"/> or <paramref name="rightLocation"/> or <paramref name="centerLocation"/> 
        /// is empty.</br>
        /// <br>The projection is invalid.</br>
        /// </exception>
        public MetaDataLinearBorder(string leftLocation, string centerLocation, string rightLocation,
            SymmetricProjectionUsage projection): base(leftLocation, centerLocation, rightLocation, projection)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataLinearBorder class.
        /// </summary>
        /// <param name="leftLocation">The location of the left image of the border.</param>
        /// <param name="centerLocation">The location of the center image of the border.</param>
        /// <param name="rightLocation">The location of the right image of the border.</param>
        /// <exception cref="System.ArgumentException">The <paramref name="leftLocation"/> or
        /// <paramref name="rightLocation"/> or <paramref name="centerLocation"/> is empty.</exception>
        public MetaDataLinearBorder(string leftLocation, string centerLocation, string rightLocation): 
            this(leftLocation, centerLocation, rightLocation, SymmetricProjectionUsage.None)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataLinearBorder class.
        /// </summary>
        /// <param name="border">The border to copy.</param>
        public MetaDataLinearBorder(MetaDataLinearBorder border): base(border)
        {
            // These setters do no validation, so the copy takes the values as they are.
            DefaultDesignTimeAnnotationLocation = border.DefaultDesignTimeAnnotationLocation;
            UserClippingEdge = border.UserClippingEdge;
            MaxRatioBetweenThicknessAndLength = border.MaxRatioBetweenThicknessAndLength;
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public override object Clone()
        {
            return new MetaDataLinearBorder(this);
        }

        internal float ClippingEdge
        {
            get
            {
                // Always returns zero; UserClippingEdge is a separate value and is not used by
                // this getter.
                return 0;
            }
        }

        /// <summary>
        /// Gets and sets the user clipping edge.
        /// </summary>
        [TypeConverter(typeof(SizeFTypeConverter))]
        public SizeF UserClippingEdge
        {
            get
            {
                return m_userClippingEdge;
            }
            set
            {
                m_userClippingEdge = value;
            }
        }

        /// <summary>
        /// Gets and sets the default annotation frame location. This member is only used at design time.
        /// </summary>
        [TypeConverter(typeof(PointFTypeConverter))]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PointF DefaultDesignTimeAnnotationLocation
        {
            get
            {
                return m_defaultAnnotationLocation;
            }
            set
            {
                m_defaultAnnotationLocation = value;
            }
        }

        /// <summary>
        /// Gets or sets the maximum ratio between the thickness of the border and the length of the gauge.
        /// </summary>
        public float MaxRatioBetweenThicknessAndLength
        {
            get
            {
                return m_maxRatioBetweenThicknessAndLength;
            }
            set
            {
                // Any value is accepted, including zero or negative numbers.
                m_maxRatioBetweenThicknessAndLength = value;
            }
        }
    }
}
