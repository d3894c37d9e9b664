/*
 * Holds the drawing attributes that an XML group element passes on to its contents. A child starts
 * from its parent's opacity, stroke color and blending mode, then applies its own attributes on
 * top. The parameterless constructor creates the root of such a chain. The two-argument
 * constructor reads the element the reader is currently on.
 */
using System.Xml;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.Diagnostics.CodeAnalysis;

namespace DravoTec.WinForms.Gauge.VectorialEngine
{
    [SuppressMessage("Microsoft.Design", "CA1034")]
    internal sealed class GroupInfo
    {
        /// <summary>
        /// Copies the three inheritable values before Process runs, so that Process refines them
        /// rather than starting from scratch; Id is not inherited and stays null unless the element
        /// has an id attribute.
        /// </summary>
        public GroupInfo(GroupInfo parent, System.Xml.XmlReader xmlReader)
        {
            m_opacity = parent.Opacity;
            m_strokeColor = parent.StrokeColor;
            m_blendingMode = parent.BlendingMode;
            this.Process(xmlReader);
        }

        /// <summary>
        /// Root values: full opacity (1.0), no stroke color, Normal blending and a fixed id.
        /// </summary>
        public GroupInfo()
        {
            m_strokeColor = Color.Empty;
            m_id = "GroupInfoRoot";
            m_opacity = VectorialOpacity.FullOpacity;
            m_blendingMode = AdobeBlendingMode.Normal;
        }

        public AdobeBlendingMode BlendingMode
        {
            [DebuggerStepThrough]
            get { return m_blendingMode; }
        }

        /// <summary>
        /// Walks every attribute of the current element and leaves the reader on the last
        /// attribute, not moved back to the element; an element with no attributes changes nothing.
        /// </summary>
        private void Process(XmlReader xmlReader)
        {
            if (!xmlReader.MoveToFirstAttribute())
            {
                return;
            }
            do
            {
                switch (xmlReader.Name)
                {
                    case "style":
                        {
                            string value;
                            value = EngineUtils.GetStyleValue(xmlReader.Value, "opacity:");
                            if (value != null)
                            {
                                // Multiplies instead of replacing, so opacity accumulates down the
                                // tree: a parent at 0.5 with "opacity:0.4" gives 0.2. The
                                // invariant culture makes the dot the decimal separator.
                                this.m_opacity.Combine(new VectorialOpacity(float.Parse(value, CultureInfo.InvariantCulture)));
                            }
                            value = EngineUtils.GetStyleValue(xmlReader.Value, "stroke:");
                            if (value != null)
                            {
                                this.m_strokeColor = EngineUtils.ColorFromString(value);
                            }
                            // Runs for every style attribute, so the value derived from the style
                            // replaces the blending mode inherited from the parent.
                            m_blendingMode = EngineUtils.BlendingModeFromStyle(xmlReader.Value);
                            break;
                        }
                    case "id":
                        {
                            m_id = xmlReader.Value;
                            break;
                        }
                }
            }
            while (xmlReader.MoveToNextAttribute());
        }

        public VectorialOpacity Opacity
        {
            [DebuggerStepThrough]
            get { return m_opacity; }
        }

        public System.Drawing.Color StrokeColor
        {
            [DebuggerStepThrough]
            get { return m_strokeColor; }
        }

        public string Id
        {
            [DebuggerStepThrough]
            get { return m_id; }
        }

        private VectorialOpacity m_opacity;
        private string m_id;
        private System.Drawing.Color m_strokeColor;
        private AdobeBlendingMode m_blendingMode;
    }
}
