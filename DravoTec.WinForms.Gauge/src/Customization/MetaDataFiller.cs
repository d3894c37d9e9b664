using System;
using System.Drawing.Design;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Defines the fillers metadata.
    /// </summary>
    public sealed class MetaDataFiller : MetaDataComposite, IMetaDataFiller
    {
        /// <summary>
        /// By default the filler covers everything, and the copy constructor keeps the same
        /// coverage.
        /// </summary>
        private FillerCoverage m_coverage = FillerCoverage.IncludeAll;

        /// <summary>
        /// Initializes a new instance of the MetaDataFiller class.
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
        public MetaDataFiller(string leftLocation, string centerLocation, string rightLocation,
            SymmetricProjectionUsage projection) : base(leftLocation, centerLocation, rightLocation, projection)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataFiller class.
        /// </summary>
        /// <param name="leftLocation">The location of the left image of the border.</param>
        /// <param name="centerLocation">The location of the center image of the border.</param>
        /// <param name="rightLocation">The location of the right image of the border.</param>
        /// <exception cref="System.ArgumentException">The <paramref name="leftLocation"/> or
        /// <paramref name="rightLocation"/> or <paramref name="centerLocation"/> is empty.</exception>
        public MetaDataFiller(string leftLocation, string centerLocation, string rightLocation): 
            this(leftLocation, centerLocation, rightLocation, SymmetricProjectionUsage.None)
        {
        }
        
        /// <summary>
        /// Initializes a new instance of the MetaDataFiller class.
        /// </summary>
        /// <param name="filler">The filler to copy.</param>
        public MetaDataFiller(MetaDataFiller filler): base(filler)
        {
            // Coverage is the only field added on top of what the base composite copy carries.
            m_coverage = filler.Coverage;
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>A copy of this instance.</returns>
        public override object Clone()
        {
            return new MetaDataFiller(this);
        }

        /// <summary>
        /// Returning false marks this as a stretched composite filler rather than a repeated image.
        /// </summary>
        bool IMetaDataFiller.Repeater{get{return false;}}

        /// <summary>
        /// Gets or sets the coverage.
        /// </summary>
        public FillerCoverage Coverage
        {
            get { return m_coverage; }
            set { m_coverage = value; }
        }
    }
}
