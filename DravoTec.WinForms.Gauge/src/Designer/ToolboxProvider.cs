namespace DravoTec.WinForms.Gauge.Designer
{
    using System;
    using System.Collections;
    using System.ComponentModel.Design;
    using System.Diagnostics;
    using System.Drawing;
    using System.Reflection;
    using System.Windows.Forms;

    /// <summary>
    /// Provides a shared image series for the toolbox icons
    /// </summary>
    internal class ToolboxProvider
    {
        #region Shared and singleton members

        /// <summary>
        /// Singleton accessor
        /// </summary>
        private static ToolboxProvider s_current = new ToolboxProvider();

        /// <summary>
        /// Singleton accessor
        /// </summary>
        public static ToolboxProvider Current
        {
            get { return s_current; }
        }

        /// <summary>
        /// Returns the color that will be painted in transparent: Magenta
        /// </summary>
        public static Color TransparentColor
        {
            get { return Color.Magenta; }
        }

        /// <summary>
        /// For an inner gauge type, the hosting gauge type is taken from the first constructor that
        /// has exactly one parameter. It returns null if none exists.
        /// </summary>
        static Type GetGaugeType(Type type)
        {
            Type result = null;
            if (ShareUtils.IsInnerGaugeType(type))
            {
                foreach (ConstructorInfo info in type.GetConstructors(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public))
                {
                    if (info.GetParameters().Length == 1)
                    {
                        result = info.GetParameters()[0].ParameterType;
                        break;
                    }
                }
            }
            else
                result = type;
            return result;
        }

        /// <summary>
        /// Retrieves the right image associated with the type.
        /// </summary>
        public Image this[Type gaugeType]
        {
            // Throws when GetGaugeType returns null, since Name is read on the result.
            get { return this[GetGaugeType(gaugeType).Name]; }
        }

        /// <summary>
        /// Retrieves the right image associated with the gauge name, not the full name.
        /// </summary>
        public Image this[string gaugeTypeName]
        {
            get
            {
                // Looks up by name suffix, so a short name matches a stored key such as
                // RadialGauge. Hashtable order is unspecified, so if several keys match, which one
                // wins is undefined.
                if (m_images.Count == 0)
                    return null;
                // find the right image.
                foreach (DictionaryEntry entry in m_images)
                {
                    string key = (string)entry.Key;
                    if (key.EndsWith(gaugeTypeName))
                        return (Image)entry.Value;
                }
                return null;
            }
        }
        #endregion

        #region Constructor

        /// <summary>
        /// The hashtable containing the images.
        ///</summary>
        private readonly Hashtable m_images;

        /// <summary>
        /// Constructor specific to Singleton
        /// </summary>
        private ToolboxProvider()
        {
            m_images = new Hashtable();
            try
            {
                // Load failures are only traced, leaving the table empty. The indexers then return
                // null, and callers must handle that.
                LoadImages();
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("Error when loading the toolbox images. Message: {0} - Stack: {1}", ex.Message, ex.StackTrace));
            }
        }
        #endregion

        #region Loading images from separate files

        private void LoadImages()
        {
            m_images.Clear();
            string fileName = "Toolbox.High";
            Bitmap bitmap = ShareUtils.GetResourceBitmap(fileName);

            // --- Fill the hashtable --- .

            // strip of images.
            ImageList list = new ImageList();
            // AddStrip splits the bitmap into square images at the list's ImageSize.
            list.Images.AddStrip(bitmap);
            for (int i = 0; i < list.Images.Count; i++)
            {
                string key;
                switch (i)
                {
                    case 0:
                        key = "RadialGauge";
                        break;

                    case 1:
                        key = "HorizontalGauge";
                        break;

                    case 2:
                        key = "VerticalGauge";
                        break;

                    // Every image from index 3 onward is stored under DigitalPanel, so only the
                    // last such image is kept.
                    default:
                        key = "DigitalPanel";
                        break;
                }
                m_images[key] = list.Images[i];
            }

        }
        #endregion

    }

}
