/*
 * Holds a drawable template parsed from XAML text: a list of shapes plus an optional resource
 * dictionary and named bindings. Assigning Template releases the previous shapes and resources and
 * re-parses at once, with the parser feeding results back through SetValue for Resources and
 * AddChild for shapes. Paint and GetBorderShape walk the shapes in the order they were added.
 * ReleaseAll disposes the shapes and any nested templates held as resources, either erasing them
 * or, when caching is on, leaving them in place.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Xml;
using System.Collections.Generic;
using System.IO.IsolatedStorage;

namespace SysaVo.WinForms.Internal.Vector
{
public class DataTemplate : XamlObject, IDrawableContainer, IDisposable
    {
        List<Shape> m_shapes;
        BindingCollection m_bindings;
        string m_template;
        ResourceDictionary m_resources;
        /// <summary>
        /// When true, ReleaseAll(false) leaves shapes and resources untouched, and only an erasing
        /// release frees them.
        /// </summary>
        bool m_cacheResources;
        ResourceDictionary.ResourceKeyParser m_keyParser;

        public DataTemplate()
            : base()
        {
            m_shapes = new List<Shape>();
            m_cacheResources = false;
        }
        public DataTemplate(string template, ResourceDictionary.ResourceKeyParser keyParser)
            : this()
        {
            if (keyParser != null)
                m_keyParser = keyParser;
            Template = template;
        }

        /// <summary>
        /// Only the Resources property is accepted; any other name returns false.
        /// </summary>
        public override bool SetValue(string name, object value)
        {
            switch (name)
            {
                case "Resources":
                    m_resources = (ResourceDictionary)value;
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Every child must be a Shape; anything else fails the cast with InvalidCastException.
        /// </summary>
        public override bool AddChild(object child)
        {
            m_shapes.Add((Shape)child);
            return true;
        }

        public string Template
        {
            get { return m_template; }
            set
            {
                // Parsing happens synchronously, so malformed XML surfaces as an exception from
                // this assignment, after the old content has already been released.
                m_template = value;
                StringReader reader = new StringReader(m_template);
                ParseTemplate(reader);
            }
        }

        internal bool CacheResources
        {
            get { return m_cacheResources; }
            set { m_cacheResources = value; }
        }
		public ResourceDictionary Resources
		{
			get { return m_resources; }
		}

        internal List<Shape> Shapes
        {
            get { return m_shapes; }
        }

        public BindingCollection Bindings
        {
            get
            {
                if (m_bindings == null)
                    m_bindings = new BindingCollection();
                return m_bindings;
            }
        }

        /// <summary>
        /// Returns null both when there are no resources and when the key is absent, so a missing
        /// key looks the same as a stored null.
        /// </summary>
        public object GetDefaultValue(object key)
        {
            if (m_resources != null)
                return m_resources.ContainsKey(key) ? m_resources[key] : null;
            return null;
        }
        /// <summary>
        /// Returns null rather than an empty enumerator when no resources were parsed.
        /// </summary>
        public IEnumerator GetDefaultValueKeys()
        {
            if (m_resources != null)
                return m_resources.Keys.GetEnumerator();
            return null;
        }
        public void Paint(IGraphicsEx gx, RectangleF rect, float opacity, DataTemplatePaintFlags flags)
        {
            if (m_shapes == null)
                return;

            ShapePaintInfo info = new ShapePaintInfo();
            info.PaintFlags = flags;
            foreach (Shape shape in m_shapes)
            {
                // Each shape starts from the full rect, and a resolved dimension of zero keeps the
                // rect's own width or height; for example, rect 100x50 with a resolved size of
                // 20x0 gives a shape rect of 20x50.
                RectangleF shapeRect = rect;
                SizeF templSize = shape.m_size.ResolveSize(rect);
                if (templSize.Width != 0)
                    shapeRect.Width = templSize.Width;
                if (templSize.Height != 0)
                    shapeRect.Height = templSize.Height;
                // rect is passed by reference, so any change Draw makes to it carries over to the
                // shapes drawn after this one.
                shape.Draw(gx, ref rect, ref shapeRect, opacity, info);
            }
        }

        public object FindChild(string name)
        {
            foreach (Shape shape in m_shapes)
            {
                object obj = shape.FindChild(name);
                if (obj != null)
                    return obj;
            }
            return null;
        }

        /// <summary>
        /// Returns the path of the first shape that yields one; each shape gets its own fresh
        /// copies of rect, and the result is null if no shape yields a path.
        /// </summary>
        public GraphicsPath GetBorderShape(IGraphicsEx gx, RectangleF rect)
        {
            if (m_shapes != null)
                foreach (Shape shape in m_shapes)
                {
                    RectangleF templRect = rect;
                    RectangleF shapeRect = rect;
                    GraphicsPath path = shape.GetPath(gx, ref templRect, ref shapeRect);
                    if (path != null)
                        return path;
                }
            return null;
        }

        void ParseTemplate(TextReader templateReader)
        {
            // Releases and erases the current shapes and resources first, so a re-parse never
            // mixes old and new content.
            Dispose();
            XmlTextReader reader = new XmlTextReader(templateReader);
            // The resolver answers every external entity request with an in-memory stream, so the
            // reader never opens files or URLs.
            reader.XmlResolver = new MemoryXmlResolver();
			reader.MoveToContent();
			XamlParser.Parse(reader, this, this, this, m_keyParser, null);
            reader.Close();
        }
        void ParseTemplate(string templateUri)
        {
            FileStream file = null;
            TextReader reader = null;
            try
            {
                file = File.Open(templateUri, FileMode.Open,
                                            FileAccess.Read, FileShare.ReadWrite);
                reader = new StreamReader(file);
                ParseTemplate(reader);
            }
            finally
            {
                if (reader != null)
                    reader.Close();
                if (file != null)
                    file.Close();
            }
        }

        public void Dispose()
        {
            ReleaseAll(true);
        }

		internal void ReleaseAll(bool erase)
        {
            // A non-erasing release does nothing at all when resources are cached.
            if (!erase && m_cacheResources)
                return;

            if (m_shapes != null)
            {
                foreach (Shape shape in m_shapes)
                    shape.Dispose(erase);
                if (erase)
                    m_shapes.Clear();
            }

			if (m_resources != null)
			{
				// Templates stored as resources are released recursively with the same erase flag;
				// other resource values are only dropped from the dictionary when erasing.
				foreach (object value in m_resources.Values)
				{
					DataTemplate dataTemplate = value as DataTemplate;
					if (dataTemplate != null)
						dataTemplate.ReleaseAll(erase);
				}
				if (erase)
					m_resources.Clear();
			}
        }

        #region IDrawableContainer Members

        ResourceDictionary IDrawableContainer.Resources
        {
            get
            {
                return m_resources;
            }
        }

        #endregion
    }
}
