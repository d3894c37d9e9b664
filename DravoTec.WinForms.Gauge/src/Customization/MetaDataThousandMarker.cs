namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Defines the metadata for a thousand marker.
    /// </summary>
    public sealed class MetaDataThousandMarker : MetaDataNonComposite
    {
        /// <summary>
        /// Initializes a new instance of the MetaDataThousandMarker class.
        /// </summary>
        /// <param name="location">The image location of the resulted paint.</param>
        public MetaDataThousandMarker(string location): base(location, Orientation.Horizontal)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataThousandMarker class.
        /// </summary>
        /// <param name="marker">The thousand marker to copy.</param>
        public MetaDataThousandMarker(MetaDataThousandMarker marker): base(marker)
        {
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public override object Clone()
        {
            // Returns a new instance built by the copy constructor, so edits to the clone leave
            // this marker untouched.
            return new MetaDataThousandMarker(this);
        }
    }
}
