/*
 * Opens named resources as streams in a given encoding, and can check beforehand whether a name is
 * available.
 */
using System.IO;
using System.Text;

namespace DravoTec.WinForms.Gauge.Customization.Loading
{
    internal interface IResourceLocalizator
    {
        Stream GetResourceStream(string resourceName, Encoding encoding);
        bool CanGetResourceStream(string resourceName);
        string Name { get; }
    }
}
