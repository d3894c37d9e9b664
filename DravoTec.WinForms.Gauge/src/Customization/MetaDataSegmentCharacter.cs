using System;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Defines the metadata for a segment character.
    /// </summary>
    public sealed class MetaDataSegmentCharacter : MetaDataDigitalCharacter
    {
        private const float c_yColonDotOffset = 0.6f;
        private const float c_distanceBetweenColonDots = 0.4f;
        private const float c_dotSize = 0.07f;

        private DecimalDotStyle m_decimalDotStyle;
        private ThousandMarkerStyle m_thousandMarkerStyle;
        /// <summary>
        /// The colon offset, spacing and dot size start from the class constants, so a fresh
        /// character always has a positive dot size and a non-negative colon spacing.
        /// </summary>
        private float m_yColonDotOffset = c_yColonDotOffset;
        private float m_distanceBetweenColonDots = c_distanceBetweenColonDots;
        private float m_dotSize = c_dotSize;

        /// <summary>
        /// Initializes a new instance of the MetaDataSegmentCharacter class.
        /// </summary>
        /// <param name="location">The image location of the resulted paint.</param>
        /// <param name="type">The type of the digital character.</param>
        /// <exception cref="System.ArgumentException">The type is not a valid segment type.</exception>
        public MetaDataSegmentCharacter(string location, DigitalMappingType type): base(location, type)
        {
            // Only the two segment layouts are accepted, so a dot-matrix or other mapping type
            // fails here rather than later when segments are drawn.
            if(type != DigitalMappingType.SevenSegments && type != DigitalMappingType.FourteenSegments)
                throw new ArgumentException("The type can only be a segment.", "type");

            // The decimal dot starts as a circle and the thousand marker as the normal style; the
            // copy constructor carries both over unchanged.
            m_decimalDotStyle = DecimalDotStyle.Circle;
            m_thousandMarkerStyle = ThousandMarkerStyle.Normal;
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataSegmentCharacter class.
        /// </summary>
        /// <param name="character">The segment to copy.</param>
        public MetaDataSegmentCharacter(MetaDataSegmentCharacter character): base(character)
        {
            m_decimalDotStyle = character.DecimalDot;
            m_thousandMarkerStyle = character.ThousandMarker;
            // Going through the setters re-runs their range checks; the source already passed
            // them, so the copy cannot throw here.
            ColonDotVerticalOffset = character.ColonDotVerticalOffset;
            ColonDotVerticalSpace = character.ColonDotVerticalSpace;
            DotSize = character.DotSize;
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public override object Clone()
        {
            return new MetaDataSegmentCharacter(this);
        }

        /// <summary>
        /// Gets or sets the appearance of the decimal dot.
        /// </summary>
        public DecimalDotStyle DecimalDot
        {
            get { return m_decimalDotStyle; }
            set { m_decimalDotStyle = value; }
        }

        /// <summary>
        /// Gets or sets the appearance of the thousand marker.
        /// </summary>
        public ThousandMarkerStyle ThousandMarker
        {
            get { return m_thousandMarkerStyle; }
            set { m_thousandMarkerStyle = value; }
        }

        /// <summary>
        /// Gets or sets the vertical offset of a colon dot.
        /// </summary>
        public float ColonDotVerticalOffset
        {
            get { return m_yColonDotOffset; }
            set { m_yColonDotOffset = value; }
        }

        /// <summary>
        /// Gets or sets the vertical space between the tow colon dots.
        /// </summary>
        /// <exception cref="System.ArgumentException">The distance should be positive.</exception>
        public float ColonDotVerticalSpace
        {
            get { return m_distanceBetweenColonDots; }
            set
            {
                // Zero is accepted and puts both colon dots at the same height; only negative
                // spacing is rejected.
                if(value < 0)
                    throw new ArgumentException("The distance should be positive.");
                m_distanceBetweenColonDots = value;
            }
        }

        /// <summary>
        /// Gets or sets the dot size for the decimal dot, the thousand marker and the colon dots.
        /// </summary>
        /// <exception cref="System.ArgumentException">The size should be greater than zero.</exception>
        public float DotSize
        {
            get { return m_dotSize; }
            set
            {
                // Zero is rejected as well as negatives, because the same size is used for the
                // decimal dot, the thousand marker and both colon dots.
                if(value <= 0)
                    throw new ArgumentException("The size should be greater than zero.");
                m_dotSize = value;
            }
        }
    }
}
