/*
 * Round-trips values through the text (XML) and binary persistence writers and readers. Each test
 * writes to a MemoryStream under a signature, rewinds it and reads it back with the matching
 * reader. The checks cover object and culture values, numbers under a foreign thread culture, a
 * rejected signature, values kept in the target when the stream lacks them, collection and item
 * types, and a list type that stores its items by index through IListPersist. The helpers SaveXml
 * and LoadXml hold the write and read order the XML tests share.
 */
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using SysaVo.WinForms;
using SysaVo.WinForms.Internal;
using Xunit;

namespace SysaVo.WinForms.Internal.Tests
{
    public class PersistenceTests
    {
        /// <summary>
        /// Passed to every Start call, both when writing and when reading; a reader whose Start
        /// gets a different signature returns false.
        /// </summary>
        private const string Signature = "LNK";

        /// <summary>
        /// Sets three properties and leaves PostBackUrl unset, which the test of missing values
        /// relies on.
        /// </summary>
        private static Link CreateLink()
        {
            Link link = new Link();
            link.Url = "http://example.org/page";
            link.Target = "_blank";
            link.Reload = true;
            return link;
        }

        /// <summary>
        /// Start must come before WriteObject, and the writer is disposed before the stream is
        /// rewound so its output is complete; the position is set back to 0 so the reader starts at
        /// the signature.
        /// </summary>
        private static MemoryStream SaveXml(Link link)
        {
            MemoryStream stream = new MemoryStream();
            using (PersistXmlWrite writer = new PersistXmlWrite(stream, CultureInfo.InvariantCulture))
            {
                writer.Start(link, Signature);
                writer.WriteObject("Link", link, typeof(Link));
            }
            stream.Position = 0;
            return stream;
        }

        /// <summary>
        /// Reads into the object given as into; the asserts fail the calling test if the signature
        /// does not match or no "Link" entry was found.
        /// </summary>
        private static Link LoadXml(Stream stream, Link into)
        {
            using (PersistXmlRead reader = new PersistXmlRead(stream, CultureInfo.InvariantCulture))
            {
                Assert.True(reader.Start(into, Signature));
                bool wasRead;
                Link result = (Link)reader.ReadObject("Link", into, typeof(Link), out wasRead);
                Assert.True(wasRead);
                return result;
            }
        }

        [Fact]
        public void XmlRoundTripKeepsLinkValues()
        {
            // A fresh Link is the target, so every value checked below must come from the stream.
            Link copy = LoadXml(SaveXml(CreateLink()), new Link());

            Assert.Equal("http://example.org/page", copy.Url);
            Assert.Equal("_blank", copy.Target);
            Assert.True(copy.Reload);
        }

        [Fact]
        public void BinaryRoundTripKeepsLinkValues()
        {
            Link source = CreateLink();
            MemoryStream stream = new MemoryStream();
            using (PersistBinaryWrite writer = new PersistBinaryWrite(stream))
            {
                writer.Start(source, Signature);
                writer.WriteObject("Link", source, typeof(Link));
            }
            stream.Position = 0;

            Link copy;
            using (PersistBinaryRead reader = new PersistBinaryRead(stream))
            {
                // The binary reader is given no target object, so the Link read below is built by
                // the reader from the stream.
                Assert.True(reader.Start(null, Signature));
                bool wasRead;
                copy = (Link)reader.ReadObject("Link", null, typeof(Link), out wasRead);
            }

            Assert.Equal(source.Url, copy.Url);
            Assert.Equal(source.Target, copy.Target);
            Assert.True(copy.Reload);
        }

        [Fact]
        public void BinaryReaderRejectsOtherSignature()
        {
            MemoryStream stream = new MemoryStream();
            using (PersistBinaryWrite writer = new PersistBinaryWrite(stream))
            {
                // Only the signature is written; there is nothing after it.
                writer.Start(this, Signature);
            }
            stream.Position = 0;

            using (PersistBinaryRead reader = new PersistBinaryRead(stream))
            {
                // "XYZ" differs from the written "LNK", so Start reports the stream as not
                // matching.
                Assert.False(reader.Start(null, "XYZ"));
            }
        }

        [Fact]
        public void XmlReadKeepsValuesMissingFromTheStream()
        {
            // The text reader keeps old values, so a property that was never written (PostBackUrl)
            // stays as the target object had it.
            Link target = new Link();
            // Set on the target only; CreateLink leaves it unset, so the writer's Link has nothing
            // in that property.
            target.PostBackUrl = "http://example.org/post";

            Link copy = LoadXml(SaveXml(CreateLink()), target);

            // The reader fills the object it is given instead of making a new one, so the result
            // is that same instance.
            Assert.Same(target, copy);
            Assert.Equal("http://example.org/post", copy.PostBackUrl);
            Assert.Equal("_blank", copy.Target);
        }

        [Fact]
        public void BinaryRoundTripKeepsCultureNumberFormat()
        {
            CultureInfo culture = new CultureInfo("de-DE");
            // The currency symbol is changed from the culture's default, so reading back "EUR"
            // shows the number format is stored, not only the culture name.
            culture.NumberFormat.CurrencySymbol = "EUR";
            MemoryStream stream = new MemoryStream();
            using (PersistBinaryWrite writer = new PersistBinaryWrite(stream))
            {
                writer.Start(this, Signature);
                writer.Write("Culture", culture);
                writer.Write("None", (CultureInfo)null);
            }
            stream.Position = 0;

            CultureInfo read = null;
            // Starts as a non-null culture, so the Assert.Null below shows that the written null
            // really replaced it.
            CultureInfo none = CultureInfo.InvariantCulture;
            using (PersistBinaryRead reader = new PersistBinaryRead(stream))
            {
                Assert.True(reader.Start(null, Signature));
                Assert.True(reader.Read("Culture", ref read));
                Assert.True(reader.Read("None", ref none));
            }

            Assert.Equal("de-DE", read.Name);
            Assert.Equal("EUR", read.NumberFormat.CurrencySymbol);
            Assert.Null(none);
        }
    

        [Fact]
        public void XmlNumberReadsBackWhateverTheThreadCulture()
        {
            CultureInfo threadCulture = Thread.CurrentThread.CurrentCulture;
            // de-DE writes 1.5 as "1,5", so a value formatted or parsed with the thread culture
            // instead of the given invariant culture would not come back as 1.5.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                MemoryStream stream = new MemoryStream();
                using (PersistXmlWrite writer = new PersistXmlWrite(stream, CultureInfo.InvariantCulture))
                {
                    writer.Start(this, Signature);
                    writer.Write("Value", 1.5);
                }
                stream.Position = 0;

                double value = 0;
                using (PersistXmlRead reader = new PersistXmlRead(stream, CultureInfo.InvariantCulture))
                {
                    Assert.True(reader.Start(this, Signature));
                    Assert.True(reader.Read("Value", ref value));
                }
                Assert.Equal(1.5, value);
            }
            finally
            {
                // Restored in finally so a failing assertion does not leave de-DE on the thread
                // for later tests.
                Thread.CurrentThread.CurrentCulture = threadCulture;
            }
        }

        [Fact]
        public void XmlReadKeepsValuesAfterAnEmptyElement()
        {
            // The root element carries the signature and the first element is empty; the reads ask
            // for "First" and "Second" while the elements are lower-case, and the test expects the
            // second value to be found anyway.
            MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(
                "<LNK><first></first><second>x</second></LNK>"));

            string first = null, second = null;
            using (PersistXmlRead reader = new PersistXmlRead(stream, CultureInfo.InvariantCulture))
            {
                Assert.True(reader.Start(this, Signature));
                // Its result is not checked; what matters is that the read after it still finds
                // "second".
                reader.Read("First", ref first);
                Assert.True(reader.Read("Second", ref second));
            }
            Assert.Equal("x", second);
        }

        /// <summary>
        /// Declared in the test assembly, so its type must be written and resolved from there
        /// rather than from a framework assembly.
        /// </summary>
        public class NameList : ArrayList
        {
        }

        [Fact]
        public void XmlTypesResolveAfterItemsFromAnotherAssembly()
        {
            // The test assembly is the main one here, so the links carry an assembly attribute.
            MemoryStream stream = new MemoryStream();
            using (PersistXmlWrite writer = new PersistXmlWrite(stream, CultureInfo.InvariantCulture))
            {
                writer.Start(this, Signature);
                // The declared type is ArrayList and no item type is given, so each Link item
                // carries its own type in the stream.
                writer.WriteCollection("Links", new ArrayList { CreateLink(), CreateLink() }, typeof(ArrayList), null);
                // No declared collection type, so the stream records the NameList type; its items
                // are strings.
                writer.WriteCollection("Tail", new NameList { "x" }, null, typeof(string));
            }
            stream.Position = 0;

            // An existing list is passed as the target, which the reader fills.
            ArrayList links = new ArrayList();
            ICollection tail;
            using (PersistXmlRead reader = new PersistXmlRead(stream, CultureInfo.InvariantCulture))
            {
                Assert.True(reader.Start(this, Signature));
                bool wasRead;
                reader.ReadCollection("Links", links, typeof(ArrayList), null, out wasRead);
                // No target is passed, so the reader creates the collection from the type in the
                // stream; the test expects a NameList back.
                tail = reader.ReadCollection("Tail", null, null, typeof(string), out wasRead);
            }
            Assert.Equal(2, links.Count);
            Assert.IsType<Link>(links[1]);
            Assert.IsType<NameList>(tail);
        }

        // A table that stores each item under its position; the item "-" has no place, so it is
        // written as the null index marker alone and leaves its slot empty when read back.
        public sealed class IndexedTable : List<string>, IListPersist
        {
            /// <summary>
            /// Each item has one index, named "index".
            /// </summary>
            int IListPersist.GetIndexes(out string[] names)
            {
                names = new[] { "index" };
                return 1;
            }

            /// <summary>
            /// For { "a", "-", "c" }: "a" gives [0], "c" gives [2] and "-" gives null; IndexOf
            /// finds the first match, so a repeated string would map to the first position, and a
            /// null item maps to 0.
            /// </summary>
            void IListPersist.EnumeratedItemToIndex(object item, out int[] indexes, out object value)
            {
                value = item;
                indexes = (string)item == "-" ? null : new[] { item == null ? 0 : IndexOf((string)item) };
            }

            object IListPersist.ItemFromIndex(int[] indexes)
            {
                // An index beyond the end yields null instead of throwing.
                return indexes[0] < Count ? this[indexes[0]] : null;
            }

            void IListPersist.SetItem(int[] indexes, object item)
            {
                // Pads with nulls until the index exists; setting index 2 on an empty table adds
                // three nulls and then sets the third.
                while (Count <= indexes[0])
                    Add(null);
                this[indexes[0]] = (string)item;
            }
        }

        [Fact]
        public void BinaryRoundTripOfAnIndexedListSkipsAnItemWithoutIndex()
        {
            MemoryStream stream = new MemoryStream();
            using (PersistBinaryWrite writer = new PersistBinaryWrite(stream))
            {
                writer.Start(this, Signature);
                // "-" has no index, so it goes into the stream as the null index marker alone.
                writer.WriteCollection("Table", new IndexedTable { "a", "-", "c" }, typeof(IndexedTable), typeof(string));
                // Written after the table so the test can check the reader ends exactly where the
                // table's data ends.
                writer.Write("After", "x");
            }
            stream.Position = 0;

            IndexedTable table = new IndexedTable();
            string after = null;
            using (PersistBinaryRead reader = new PersistBinaryRead(stream))
            {
                Assert.True(reader.Start(null, Signature));
                bool wasRead;
                reader.ReadCollection("Table", table, typeof(IndexedTable), typeof(string), out wasRead);
                Assert.True(reader.Read("After", ref after));
            }

            // Slot 1 stays null because "-" was never given a position; "c" is set at index 2,
            // which pads slot 1.
            Assert.Equal(new[] { "a", null, "c" }, table);
            Assert.Equal("x", after);
        }
    }
}
