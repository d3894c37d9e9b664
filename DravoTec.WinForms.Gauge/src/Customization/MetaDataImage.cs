using System;
using System.Drawing;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Customization.Loading;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Defines an image.
    /// </summary>
    internal class MetaDataImage : BaseMetaDataImage
    {
        private readonly string m_imageName;

        /// <summary>
        /// Initializes a new instance of the MetaDataImage class.
        /// </summary>
        /// <param name="imageName">The name of the vectorial image embedded in this structure.</param>
        /// <param name="orientation">the orientation of the image.</param>
        /// <param name="penBoudingBox">Indicates whether the pen bounding box should be used or not.</param>
        /// <exception cref="System.ArgumentException">The <paramref name="imageName"/> is null or empty.</exception>
        internal MetaDataImage(string imageName, Orientation orientation, bool penBoudingBox):base(orientation, penBoudingBox)
        {
            if(imageName == null)
                throw new ArgumentNullException("imageName");
            // Unlike ResourceLocalizable, only an exactly empty name is refused here; a name made
            // of whitespace passes.
            if(imageName == string.Empty)
                throw new ArgumentException("The image name should not be empty.", "imageName");
            m_imageName = imageName;
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataImage class.
        /// </summary>
        /// <param name="imageName">The name of the vectorial image embedded in this structure.</param>
        internal MetaDataImage(string imageName): 
                                    this(imageName, Orientation.Horizontal, false)
        {
        }

        /// <summary>
        /// Initializes a new instance of the MetaDataImage class.
        /// </summary>
        /// <param name="image">The image to copy.</param>
        internal MetaDataImage(MetaDataImage image): base(image)
        {
            m_imageName = image.ImageName;
        }

        /// <summary>
        /// Retrieve the name of the vectorial image embedded in this structure.
        /// </summary>
        public string ImageName
        {
            get
            {
                return m_imageName;
            }
        }

        /// <summary>
        /// Gets a string that describes this instance.
        /// </summary>
        /// <returns>The string that describes this instance.</returns>
        public override string ToString()
        {
            return string.Format("{0} ({1})", GetType().Name, ImageName);
        }

        /// <summary>
        /// Gets the size of the vectorial image.
        /// </summary>
        [TypeConverter(typeof(SizeFTypeConverter))]
        public override SizeF Size
        {
            get
            {
                // Each call looks the state up again in the current library, so the result depends
                // on which library is current at that moment.
                return ResourceLibrary.Current.GetImageState(ImageName).Size;
            }
        }

        internal override VectorialImage CreateImage()
        {
            return ResourceLibrary.Current.GetImageState(ImageName).Create(UsePenBoudingBox);
        }

        /// <summary>
        /// Load the image to check if it is valid.
        /// </summary>
        internal void Load()
        {
            // The result is thrown away; the call exists so that an unknown or broken image fails
            // now rather than at first paint.
            ResourceLibrary.Current.GetImageState(ImageName);
        }
    }
}
