using System;
using System.Drawing;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Designer;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Describes the border for radial gauge.
    /// </summary>
    public class MetaDataRadialBorder : CenteredMetaDataNonComposite, IMetaDataBorder
    {
        /// <summary>
        /// With the ignore flag true the start angle of 360 is not applied; setting either angle
        /// clears the flag.
        /// </summary>
        private float m_allowableStartAngle = 360f;
        private float m_allowableSweepAngle;
        private float m_maxScaleRadius = 0.7f;
        private bool m_ignoreAllowableStartAndSweepAngle = true;
        private PointF m_defaultAnnotationLocation;

        /// <summary>
        /// Initializes a MetaDataRadialBorder instance.
        /// </summary>
        /// <param name="location">The location of the image.</param>
        public MetaDataRadialBorder(
            string location): base(location, Orientation.Horizontal, true)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataRadialBorder class.
        /// </summary>
        /// <param name="border">The border to copy.</param>
        public MetaDataRadialBorder(MetaDataRadialBorder border): base(border)
        {
            // Assigning the angles clears the ignore flag, so the flag must be copied after them
            // or the copy would lose it.
            AllowableStartAngle = border.AllowableStartAngle;
            AllowableSweepAngle = border.AllowableSweepAngle;
            MaxScaleRadius = border.MaxScaleRadius;
            IgnoreAllowableStartAndSweepAngle = border.IgnoreAllowableStartAndSweepAngle;
            DefaultDesignTimeAnnotationLocation = border.DefaultDesignTimeAnnotationLocation;
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public override object Clone()
        {
            return new MetaDataRadialBorder(this);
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

        internal override string ImageNameContainingMetaData
        {
            get
            {
                return this.Image.ImageName;
            }
        }

        /// <summary>
        /// Indicates if the allowable start angle and sweep angle should be ignored.
        /// </summary>
        public bool IgnoreAllowableStartAndSweepAngle
        {
            get
            {
                return m_ignoreAllowableStartAndSweepAngle;
            }
            set
            {
                m_ignoreAllowableStartAndSweepAngle = value;
            }
        }

        /// <summary>
        /// Gets or sets the start angle that is allowed to use with this border.
        /// </summary>
        /// <exception cref="System.ArgumentException">The value is not in [0..360].</exception>
        public float AllowableStartAngle
        {
            get
            {
                return m_allowableStartAngle;
            }
            set
            {
                // The start angle must lie in 0 to 360 degrees, both ends included.
                if (value < 0 || value > 360)
                    throw new ArgumentException();
                m_allowableStartAngle = value;
                m_ignoreAllowableStartAndSweepAngle = false;
            }
        }

        /// <summary>
        /// Gets or sets the sweep angle that is allowed to use with this border.
        /// </summary>
        /// <exception cref="System.ArgumentException">The value is no in [-360..0].</exception>
        public float AllowableSweepAngle
        {
            get
            {
                return m_allowableSweepAngle;
            }
            set
            {
                // Sweeps are zero or negative, in -360 to 0 degrees, meaning the allowed arc runs
                // clockwise from the start angle.
                if (value > 0 || value < -360)
                    throw new ArgumentException();
                m_allowableSweepAngle = value;
                m_ignoreAllowableStartAndSweepAngle = false;
            }
        }

        /// <summary>
        /// Adjust the symmetrical angles.
        /// </summary>
        /// <param name="allowableStartAngle">the start angle value to set.</param>
        public void AdjustSymetricalAllowableAngles(float allowableStartAngle)
        {
            this.AllowableStartAngle = allowableStartAngle;
            // The opposite angle is the mirror image of the start angle across the vertical axis,
            // so the allowed arc is left-right symmetric.
            float alpha = ShareUtils.GetOpppositeAngle(allowableStartAngle, SymmetricAxis.VerticalAxis);
            // The angle is reduced and then 360 is taken off, so the sweep ends up in the negative
            // range the setter requires.
            this.AllowableSweepAngle = - 360 + ShareUtils.ReduceAngle(alpha - allowableStartAngle);
        }

        /// <summary>
        /// Gets or sets the scale radius ratio.
        /// </summary>
        public float MaxScaleRadius
        {
            get
            {
                return m_maxScaleRadius;
            }
            set
            {
                m_maxScaleRadius = value;
            }
        }

        internal void AdjustPivotPoint()
        {
            // The Y center is set from half the image width, not half the height.
            YCenter = (float)Image.Size.Width / 2f;
        }
    }
}
