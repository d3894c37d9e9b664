/*
 * Maps resource keys to values for XAML-defined resources, turning key strings into key objects
 * through a replaceable parser that defaults to the identity. During parsing, an x:Key value
 * reported through HandleChildValue is parsed and remembered, and the next AddChild stores the
 * child under that key. The key must therefore arrive before its child.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections.Generic;
using System.IO.IsolatedStorage;

namespace SysaVo.WinForms.Internal.Vector
{
    public class ResourceDictionary : Dictionary<object, object>, IXamlObject
    {
        object object_key;
        object m_parent;
        public delegate object ResourceKeyParser(string value);
        ResourceKeyParser m_keyParser;

        ResourceKeyParser m_defaultKeyParser;
        static ResourceKeyParser defaultParser;

        public ResourceDictionary()
            : base()
        {
            // The identity parser is created once and shared by all instances through the static
            // field.
            m_keyParser = m_defaultKeyParser = defaultParser ?? (defaultParser = delegate(string value) { return value; });
        }
        public ResourceDictionary(ResourceKeyParser parser)
            : this()
        {
            m_keyParser = parser;
        }
        public ResourceKeyParser KeyParser
        {
            get
            {
                return m_keyParser;
            }
            set
            {
                m_keyParser = value;
            }
        }

        /// <summary>
        /// Hides the base indexer so that a missing key yields null instead of
        /// KeyNotFoundException; there is no setter.
        /// </summary>
        public new object this[object key]
        {
            get
            {
                object value;
                if (TryGetValue(key, out value))
                    return value;
                return null;
            }
        }

        /// <summary>
        /// String keys pass through the current parser first; with the default parser, "Accent"
        /// looks up the string key "Accent".
        /// </summary>
        public object this[string key]
        {
            get
            {
                object value;
                object resKey = m_keyParser(key);
                if (TryGetValue(resKey, out value))
                    return value;
                return null;
            }
        }

        #region IXamlObject Members

        bool IXamlObject.ParseValue(string name, string value)
        {
            return false;
        }

        bool IXamlObject.SetValue(string name, object value)
        {
            return false;
        }

        bool IXamlObject.AddChild(object child)
        {
            // Dictionary.Add throws if the remembered key is null or already present, for example
            // when two children follow a single x:Key.
            Add(object_key, child);
            return true;
        }

        bool IXamlObject.HandleChildValue(object child, string name, object value)
        {
            if (name == "x:Key")
            {
                object_key = m_keyParser(value.ToString());
                return true;
            }
            return false;
        }

        int IXamlObject.GetPropertyType(string name)
        {
            return 0;
        }

        object IXamlObject.Parent
        {
            get { return m_parent; }
            set { m_parent = value; }
        }

        RectangleF IXamlObject.BoundsArrange
        {
            get { return RectangleF.Empty; }
        }

        #endregion
    }
}
