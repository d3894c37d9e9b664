namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Defines a marker metadata.
    /// </summary>
    public sealed class MetaDataMarker : CenteredMetaDataNonComposite
    {
        /// <summary>
        /// Initializes a new instance of the marker class given the location and rotation point location.
        /// </summary>
        /// <param name="location">the location of the image.</param>
        public MetaDataMarker(string location): 
                                            base(location, Orientation.Vertical)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataMarker class.
        /// </summary>
        /// <param name="marker">The marker to copy.</param>
        public MetaDataMarker(MetaDataMarker marker): base(marker)
        {
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public override object Clone()
        {
            // Returns a new instance built by the copy constructor.
            return new MetaDataMarker(this);
        }
    }
}
