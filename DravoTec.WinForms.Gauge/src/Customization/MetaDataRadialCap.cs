namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Defines a cap metadata.
    /// </summary>
    public sealed class MetaDataRadialCap : CenteredMetaDataNonComposite
    {
        private bool m_rotateWithNeedle;

        /// <summary>
        /// Initializes a new instance of the MetaDataRadialCap class.
        /// </summary>
        /// <param name="location">the location of the image.</param>
        public MetaDataRadialCap(string location):
            base(location, Orientation.Vertical)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataRadialCap class.
        /// </summary>
        /// <param name="cap">The cap to copy.</param>
        public MetaDataRadialCap(MetaDataRadialCap cap): base(cap)
        {
            // Only the rotation flag is added to what the base class copies.
            m_rotateWithNeedle = cap.RotateWithNeedle;
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public override object Clone()
        {
            return new MetaDataRadialCap(this);
        }

        /// <summary>
        /// Gets or sets the flag indicating the rotation of the cap with the needle.
        /// </summary>
        public bool RotateWithNeedle
        {
            get { return m_rotateWithNeedle; }
            set { m_rotateWithNeedle = value; }
        }
    }
}
