/*
 * Turns a resource name into a readable stream. GetStream first treats the name as a file path.
 * Otherwise it asks a localizator picked by ResourceType, passing the Encoding inherited from
 * Resource. For Svg it appends each known extension in turn and reports the matching serialization
 * type for the first hit. A resource that cannot be found throws, unless noResolveException is
 * set, in which case null is returned.
 */
using System;
using System.Text;
using System.IO;
using DravoTec.WinForms.Gauge.Customization.Loading;

namespace DravoTec.WinForms.Gauge.Customization
{
    internal class ResourceLocalizable : Resource
    {
        private readonly string m_resourceName;
        public ResourceLocalizable(string resourceName, ResourceType resourceType) : base(resourceType)
        {
            if (resourceName == null)
                throw new ArgumentNullException("resourceName");

            // Trim runs before the comparison, so a name made only of spaces is rejected too, not
            // just an empty one.
            if (resourceName.Trim() == String.Empty)
                throw new ArgumentException("cannot be empty.", "resourceName");

            m_resourceName = resourceName;
        }

        public string ResourceName
        {
            get
            {
                return m_resourceName;
            }
        }

        /// <summary>
        /// This array and the next are parallel by index, so a hit on ".xml" reports
        /// ResourceSerializationType.Xml.
        /// </summary>
        private static readonly string[] s_validSvgExtensions ={ ".dat", ".xml", ".svg" };
        private static readonly ResourceSerializationType[] s_svgSerializations ={
                    ResourceSerializationType.Binary, ResourceSerializationType.Xml, ResourceSerializationType.None };

        public override Stream GetStream(out ResourceSerializationType serializationType, bool noResolveException)
        {
            Stream stream = null;
            serializationType = ResourceSerializationType.None;

            // A file on disk wins over every localizator, and serializationType then stays None
            // whatever extension the file has.
            if (File.Exists(ResourceName))
                return new FileStream(ResourceName, FileMode.Open, FileAccess.Read);

            if (ResourceType == ResourceType.Svg)
            {
                // The first extension that resolves wins, so "name.dat" is chosen over "name.svg"
                // when both exist.
                for (int index = 0; index < s_validSvgExtensions.Length; index++)
                {
                    string extension = s_validSvgExtensions[index];
                    stream = ChainedResourceLocalizator.SvgLocalizator.GetResourceStream(
                        string.Format("{0}{1}", ResourceName, extension), Encoding);
                    if (stream != null)
                    {
                        serializationType = s_svgSerializations[index];
                        break;
                    }
                }
            }
            else
            {
                IResourceLocalizator locator = null;
                switch (ResourceType)
                {
                    case ResourceType.PaletteColor:
                    case ResourceType.PaletteMapping:
                        locator = ChainedResourceLocalizator.PaletteLocalizator;
                        break;
                    case ResourceType.DigitalMapping:
                    // Any type not listed above, not only DigitalMapping, falls back to the
                    // digital mapping localizator.
                    default:
                        locator = ChainedResourceLocalizator.DigitalMappingLocalizator;
                        break;
                }

                stream = locator.GetResourceStream(ResourceName, Encoding);
            }

            // When noResolveException is true, a miss comes back as null instead of an exception.
            if (!noResolveException && stream == null)
                throw new InvalidOperationException(string.Format("The resource \"{0}\" was not found.", ResourceName));

            return stream;
        }
    }
}
