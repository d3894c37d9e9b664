using System;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Describes the repeater metadata.
    /// </summary>
    public sealed class MetaDataRepeater : MetaDataNonComposite, IMetaDataFiller
    {
        /// <summary>
        /// The gap defaults to 10 percent of the image size along the orientation.
        /// </summary>
        private float m_gap = 0.1f;

        /// <summary>
        /// Initializes a new instance of the MetaDataRepeater class.
        /// </summary>
        /// <param name="location">the location of the image.</param>
        /// <param name="orientation">the orientation of the repeater.</param>
        public MetaDataRepeater(string location, Orientation orientation): base(location, orientation)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataRepeater class.
        /// </summary>
        /// <param name="repeater">The repeater to copy.</param>
        public MetaDataRepeater(MetaDataRepeater repeater): base(repeater)
        {
            m_gap = repeater.GapInPercentOfWidth;
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public override object Clone()
        {
            return new MetaDataRepeater(this);
        }

        /// <summary>
        /// Tells users of the filler interface to draw this image repeatedly, unlike
        /// MetaDataFiller.
        /// </summary>
        bool IMetaDataFiller.Repeater{get{return true;}}

        /// <summary>
        /// Gets or sets the gap between image. The percentage is bound to the size of the image
        /// along the orientation. 
        /// </summary>
        public float GapInPercentOfWidth
        {
            get 
            {
                return m_gap;
            }
            set
            {
                // The check reads the new value, so a negative value
                // is never stored.
                if (value < 0)
                    throw new ArgumentException("The gap should be greater or equal to zero.");
                m_gap = value;
            }
        }
    }
}
