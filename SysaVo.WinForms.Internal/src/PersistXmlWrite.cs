/*
 * Writes an object graph as XML under a root element named by the signature. Elements are opened
 * lazily: OpenElement and the typed pushes only queue an XmlElementState on m_path.
 * WriteAttributesAndContentNewLine emits every queued element once content arrives, so a pushed
 * element that never gets content is dropped when popped with emptyEndElement true. Each element
 * carries a "type" attribute when its type was resolved. It gets an "assembly" attribute only when
 * that assembly differs from the top of m_assemblies, and m_writtenPushes remembers which written
 * elements must pop that stack when they end. Start must precede writes, and Dispose closes the
 * root and flushes.
 */
using System.Xml;
using System.IO;
using System.Drawing;
using System.ComponentModel;
using System.Collections.Generic;
using System.Collections;
using System.Reflection;
using System;
using System.Globalization;

namespace SysaVo.WinForms.Internal
{
    [System.CLSCompliant(false)]
    public sealed class PersistXmlWrite : SerializerBase, IPersistWriter
    {

        //is setted @ ctor
        public CultureInfo Culture { get; set; }

        //is setted @ ctor
        private XmlWriter m_writer;
        /// <summary>
        /// Elements that have been pushed but not yet written, with the innermost on top.
        /// </summary>
        private Stack<XmlElementState> m_path;
        /// <summary>
        /// Assemblies in scope, seeded by Start with MainAssembly; an element whose type lives in
        /// the top assembly omits the assembly attribute.
        /// </summary>
        private Stack<Assembly> m_assemblies;
        /// <summary>
        /// One entry per element actually written, telling its end tag whether to pop m_assemblies.
        /// </summary>
        private Stack<bool> m_writtenPushes;
        

        public PersistXmlWrite(Stream stream, CultureInfo culture)
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            // Characters that are invalid in XML are passed through instead of making the writer
            // throw.
            settings.CheckCharacters = false;
            m_writer = XmlWriter.Create(stream, settings);
            Style = PersistableStyle.HumanReadable;
            m_path = new Stack<XmlElementState>();
            m_assemblies = new Stack<Assembly>();
            m_writtenPushes = new Stack<bool>();
            // A null culture falls back to the current culture, which also formats every written
            // value.
            Culture = culture ?? CultureInfo.CurrentCulture;
        }

        //start tag
        public bool Start(object mainObject, string signature)
        {
            // Always succeeds and returns true; resetting the stacks lets the same instance write
            // another document.
            base.Start(mainObject);

            m_writer.WriteStartDocument();
            m_writer.WriteStartElement(signature);
            m_writer.WriteAttributeString("Culture", Culture.Name);

            m_path.Clear();
            m_assemblies.Clear();
            m_writtenPushes.Clear();
            m_assemblies.Push(MainAssembly);

            return true;
        }

        public bool OpenElement(string name)
        {
            // Nothing is written yet; a later CloseElement with no content in between discards
            // this element.
            PushElementName(name, false, null);
            return true;
        }

        private void PushElementName(string name, bool writeType, List<KeyValuePair<string, string>> attribs)
        {
            XmlElementState record = new XmlElementState();
            record.ElementName = name.ToLower(Culture);
            record.PushesAssembly = writeType;
            if (attribs != null)
                record.Attributes = attribs.ToArray();
            m_path.Push(record);
        }

        public void CloseElement()
        {
            // Passing true means a still-pending element is dropped rather than written empty.
            PopElementName(true);
        }

        private bool PopElementName(bool emptyEndElement)
        {
            // With no pending records, the innermost element has already been written, so only its
            // end tag and any assembly pop remain.
            if (0 == m_path.Count)
            {
                m_writer.WriteEndElement();
                if (0 < m_writtenPushes.Count && m_writtenPushes.Pop())
                    m_assemblies.Pop();
                return true;
            }

            if (!emptyEndElement)
            {
                // Forcing output writes all pending ancestors too, but ends only the innermost;
                // the outer ones are later ended through the branch above.
                WriteAttributesAndContentNewLine();
                m_writer.WriteEndElement();
                if (0 < m_writtenPushes.Count && m_writtenPushes.Pop())
                    m_assemblies.Pop();
                return true;
            }

            // The element was never written, so discarding it only has to undo its own assembly
            // push; false reports that nothing was emitted.
            XmlElementState record = m_path.Pop();
            if (record.PushesAssembly)
                m_assemblies.Pop();

            return false;
        }

        //Write(property name, property value)
        private void Write(string propertyName, object value)
        {
            // A null name writes nothing, and a null value becomes an empty element.
            if (propertyName != null)
            {
                WriteAttributesAndContentNewLine();
                m_writer.WriteElementString(propertyName.ToLower(Culture), Convert.ToString(value ?? string.Empty, Culture));
            }
        }

        private void WriteAttributesAndContentNewLine()
        {
            if (0 < m_path.Count)
            {
                // ToArray lists the stack top first, so walking backwards opens the outermost
                // pending element first; pending [a, b] with b on top emits <a><b>.
                XmlElementState[] records = m_path.ToArray();
                for (int index = records.Length - 1; index >= 0; index--)
                {
                    //new element
                    m_writer.WriteStartElement(records[index].ElementName);
                    m_writtenPushes.Push(records[index].PushesAssembly);

                    if (records[index].Attributes != null)
                    {
                        foreach (var kv in records[index].Attributes)
                        {
                            m_writer.WriteAttributeString(kv.Key, kv.Value);
                        }
                    }
                }
                m_path.Clear();
            }
        }

        public void Write(string propertyName, bool b)
        {
            Write(propertyName, (object) b);
        }

        public void Write(string propertyName, byte n)
        {
            Write(propertyName, (object) n);
        }

        public void Write(string propertyName, short n)
        {
            Write(propertyName, (object) n);
        }

        public void Write(string propertyName, ushort n)
        {
            Write(propertyName, (object) n);
        }

        public void Write(string propertyName, int n)
        {
            Write(propertyName, (object) n);
        }

        public void Write(string propertyName, uint n)
        {
            Write(propertyName, (object) n);
        }

        public void Write(string propertyName, long n)
        {
            Write(propertyName, (object) n);
        }

        public void Write(string propertyName, ulong n)
        {
            Write(propertyName, (object) n);
        }

        public void Write(string propertyName, double d)
        {
            Write(propertyName, (object) d);
        }

        public void Write(string propertyName, float f)
        {
            Write(propertyName, (object) f);
        }

        public void Write(string propertyName, string s)
        {
            Write(propertyName, (object) s);
        }

        public void Write(string propertyName, CultureInfo culture)
        {
            // Writes the culture name and then four number-format values as consecutive elements
            // sharing the same name; a null culture writes a single empty element.
            string cultureName = culture == null ? null : culture.Name;
            Write(propertyName, (object) cultureName);
            if (cultureName != null)
            {
                Write(propertyName, culture.NumberFormat.NumberGroupSeparator);
                Write(propertyName, culture.NumberFormat.NumberNegativePattern);
                Write(propertyName, culture.NumberFormat.CurrencySymbol);
                Write(propertyName, culture.NumberFormat.CurrencyNegativePattern);
            }
        }

        public void Write(string propertyName, Type type)
        {
            // Popping with false forces the element out, so its type and assembly attributes are
            // written even with no content.
            PushElementName(propertyName, type, null);
            PopElementName(false);
        }

        public void Write(string propertyName, DateTime value)
        {
            // The round-trip "o" format keeps full precision and the DateTime kind.
            Write(propertyName, (object) value.ToString("o"));
        }

        public void Write(string propertyName, Color color)
        {
            // An empty color writes nothing at all.
            if (color.IsEmpty)
                return;

            if (!color.IsNamedColor)
            {
                // For an unnamed color, Name holds hex ARGB digits, so the value reads as "#" plus
                // those digits.
                Write(propertyName, "#" + color.Name);
                return;
            }

            Write(propertyName, color.Name);
        }

        public void Write(string propertyName, Font font)
        {
            if (font == null)
                return;

            PushElementName(propertyName.ToUpper(Culture), false, null);

            string name = font.Name;
            float size = font.Size;
            bool bold = font.Bold;
            bool italic = font.Italic;
            bool underline = font.Underline;
            bool strikeout = font.Strikeout;

            // Only values that differ from the defaults are written; a default 8-point regular
            // font yields no content, and CloseElement then drops the element entirely.
            if (name != SerializerBase.DefaultFontName)
                Write("Name", name);

            if (size != 8f)
                Write("Size", (double) size);

            if (bold)
                Write("Bold", bold);

            if (italic)
                Write("Italic", italic);

            if (underline)
                Write("Underline", underline);

            if (strikeout)
                Write("Strikeout", strikeout);

            CloseElement();
        }

        public void Write(string propertyName, Image image)
        {
        }

        public void WriteObject(string propertyName, object obj, Type type)
        {
            WriteObjectElement(propertyName, obj, type, null);
        }

        public void WriteEnum(string propertyName, ulong n, Type enumType)
        {
            // Convert.ToString of the boxed enum writes its name, or the numeric text when no name
            // matches.
            Write(propertyName, Enum.ToObject(enumType, n));
        }

        public void WriteCollection(string propertyName, ICollection collection, Type collectionType, Type itemType)
        {
            WriteMixed(propertyName, collection, collectionType, itemType, false);
        }

        public void WriteArray(string propertyName, Array array, Type arrayType, Type itemType)
        {
            WriteMixed(propertyName, array, arrayType, itemType, true);
        }

        private void WriteMixed(string propertyName, object collection, Type collectionType, Type itemType, bool isArray)
        {
            if (collection != null)
            {
                // After this ref call collectionType is non-null, so the later pop is always the
                // empty form: a collection with no written items leaves no element.
                bool pushed = PushElementName(propertyName, collection, ref collectionType, null);
                PushCollectionItems(collection, itemType, isArray);
                if (pushed)
                    PopElementName(collectionType != null);
            }
        }

        private bool PushElementName(string name, object obj, ref Type type, List<KeyValuePair<string, string>> attribs)
        {
            if (name == null)
                return false;

            if (type == null)
            {
                // A type resolved from the instance is recorded as a type attribute so a reader
                // can rebuild the concrete type.
                type = obj.GetType();
                PushElementName(name, type, attribs);
            }
            else
            {
                PushElementName(name, false, attribs);
            }

            return true;
        }

        private void PushElementName(string name, Type type, List<KeyValuePair<string, string>> attribs)
        {
            string typeName = type.FullName;
            if (attribs == null)
                attribs = new List<KeyValuePair<string, string>>();
            attribs.Add(new KeyValuePair<string, string>("type", typeName));

            bool writeType = false;
            Assembly assembly = type.Assembly;
            // Example: in a MainAssembly scope, an item whose type comes from another assembly
            // gets type="Ns.T" assembly="Other", and its nested elements from that assembly omit
            // the assembly attribute until it ends.
            if (!object.ReferenceEquals((object)assembly, (object)m_assemblies.Peek()))
            {
                attribs.Add(new KeyValuePair<string, string>("assembly", assembly.GetName().Name));
                m_assemblies.Push(assembly);
                writeType = true;
            }

            PushElementName(name, writeType, attribs);
        }

        public void Dispose()
        {
            // Ends the root element opened by Start; any deeper element still open would be ended
            // instead.
            m_writer.WriteEndElement();
            m_writer.Flush();
        }

        private object WriteObjectElement(string name, object obj, Type type, List<KeyValuePair<string, string>> attribs)
        {
            if (obj == null)
                return null;

            bool pushed = PushElementName(name, obj, ref type, attribs);

            IPersistable persistable = obj as IPersistable;
            if (persistable != null)
            {
                // Save calls back into this writer; the first value it writes flushes the pending
                // element for obj.
                persistable.Save(this);
            }

            if (pushed)
            {
                // The element may be dropped only when it carries no attributes. That holds when
                // attribs is null and the type lives in MainAssembly; a passed list already holds
                // "type" or index attributes at this point.
                bool empty = object.ReferenceEquals((object)type.Assembly, (object)MainAssembly)
                    && (attribs == null || attribs.Count == 0);
                PopElementName(empty);
            }

            return obj;
        }

        private void PushCollectionItems(object collection, Type itemType, bool isArray)
        {
            IEnumerable items = collection as IEnumerable;
            IListPersist listPersist = collection as IListPersist;
            if (items == null)
                return;

            // GetIndexes supplies the attribute names and their count for multi-index lists.
            string[] indexNames = null;
            int indexCount = 0;
            if (listPersist != null)
                indexCount = listPersist.GetIndexes(out indexNames);

            int position = 0;
            foreach (object item in items)
            {
                // Null items are skipped, but position still advances, so [a, null, c] in an array
                // writes index="0" and index="2".
                if (item == null)
                {
                    position++;
                    continue;
                }

                object value = item;
                List<KeyValuePair<string, string>> attribs = new List<KeyValuePair<string, string>>();

                if (listPersist != null)
                {
                    int[] indexes;
                    // The list maps each item to its indexes and the value to store; when indexes
                    // is null, the running position fills every index attribute.
                    listPersist.EnumeratedItemToIndex(item, out indexes, out value);
                    for (int i = 0; i < indexCount; i++)
                    {
                        int index = indexes != null ? indexes[i] : position;
                        attribs.Add(new KeyValuePair<string, string>(indexNames[i], index.ToString(Culture)));
                    }

                    WriteObjectElement("item", value, itemType, attribs);
                }
                else
                {
                    if (isArray)
                        attribs.Add(new KeyValuePair<string, string>("index", position.ToString(Culture)));

                    // Built-in item types are written as converter text inside the element instead
                    // of as nested objects.
                    if (itemType != null && SerializerBase.IsBuiltInType(itemType))
                    {
                        TypeConverter converter = TypeDescriptor.GetConverter(itemType);
                        PushElementName("item", false, attribs);
                        WriteAttributesAndContentNewLine();
                        m_writer.WriteString((string)converter.ConvertTo(null, Culture, value, typeof(string)));
                        // False forces the item element out even when the converted text is empty.
                        PopElementName(false);
                    }
                    else
                    {
                        WriteObjectElement("item", value, itemType, attribs);
                    }
                }

                position++;
            }
        }


        private struct XmlElementState
        {
            public string ElementName;

            public KeyValuePair<string, string>[] Attributes;

            /// <summary>
            /// True when this element pushed its type's assembly onto m_assemblies and must pop it
            /// when it ends or is dropped.
            /// </summary>
            public bool PushesAssembly;
        }
    }
}
