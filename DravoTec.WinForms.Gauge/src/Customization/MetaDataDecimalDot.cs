namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Defines the metadata for a decimal dot.
    /// </summary>
    public sealed class MetaDataDecimalDot : MetaDataNonComposite
    {
        /// <summary>
        /// Initializes a new instance of the MetaDataDecimalDot class.
        /// </summary>
        /// <param name="location">The image location of the resulted paint.</param>
        public MetaDataDecimalDot(string location): base(location, Orientation.Horizontal)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataDecimalDot class.
        /// </summary>
        /// <param name="dot">The dot to copy.</param>
        public MetaDataDecimalDot(MetaDataDecimalDot dot): base(dot)
        {
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public override object Clone()
        {
            // Returns a new instance built by the copy constructor, so edits to the clone leave
            // this dot untouched.
            return new MetaDataDecimalDot(this);
        }
    }
}
