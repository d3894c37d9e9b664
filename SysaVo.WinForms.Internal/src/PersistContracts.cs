using System;
using System.Collections;
using System.Drawing;
using System.Globalization;
using System.IO;

namespace SysaVo.WinForms.Internal
{
    /// <summary>
    /// What readers and writers share: the style and type of the serialization, the file header
    /// values and the nesting of named elements. SerializerBase holds the state; the binary
    /// serializers and PersistInit only keep element nesting for the text formats.
    /// </summary>
    public interface IPersistBase : IDisposable
    {
        PersistableStyle Style { get; set; }

        SerializationType SerializationType { get; set; }

        int FileVersion { get; set; }

        int FileContents { get; set; }

        /// <summary>
        /// Writes or checks the signature of the stream and records the main object's assembly.
        /// A reader returns false when the stream does not start with the signature.
        /// </summary>
        bool Start(object mainObject, string signature);

        /// <summary>
        /// Opens a named element; a reader returns false when the element is not there.
        /// </summary>
        bool OpenElement(string name);

        void CloseElement();
    }

    /// <summary>
    /// Reads the properties of persisted objects. Each Read returns whether the value was found
    /// and leaves the target unchanged when it was not. Compound values (Size, Point, Rectangle,
    /// arrays of points, dictionaries, ...) are read by SerializationExtenders.
    /// </summary>
    [CLSCompliant(false)]
    public interface IPersistReader : IPersistBase
    {
        bool Read(string propertyName, ref bool value);
        bool Read(string propertyName, ref byte value);
        bool Read(string propertyName, ref short value);
        bool Read(string propertyName, ref ushort value);
        bool Read(string propertyName, ref int value);
        bool Read(string propertyName, ref uint value);
        bool Read(string propertyName, ref long value);
        bool Read(string propertyName, ref ulong value);
        bool Read(string propertyName, ref double value);
        bool Read(string propertyName, ref float value);
        bool Read(string propertyName, ref string value);
        bool Read(string propertyName, ref Type value);
        bool Read(string propertyName, ref Color value);
        bool Read(string propertyName, ref Font value);
        bool Read(string propertyName, ref Image value);
        bool Read(string propertyName, ref DateTime value);
        bool Read(string propertyName, ref CultureInfo value);

        /// <summary>
        /// Returns the raw value of an enumeration; the caller casts it to enumType.
        /// </summary>
        ulong ReadEnum(string propertyName, Type enumType, out bool wasRead);

        /// <summary>
        /// Loads an object into reference when it has the stored type, otherwise into a new
        /// instance, and returns the object read.
        /// </summary>
        object ReadObject(string propertyName, object reference, Type type, out bool wasRead);

        ICollection ReadCollection(string propertyName, ICollection collection, Type collectionType, Type itemType, out bool wasRead);

        Array ReadArray(string propertyName, Array array, Type arrayType, Type itemType, out bool wasRead);
    }

    /// <summary>
    /// Writes the properties of persisted objects. Compound values are written by
    /// SerializationExtenders.
    /// </summary>
    [CLSCompliant(false)]
    public interface IPersistWriter : IPersistBase
    {
        void Write(string propertyName, bool b);
        void Write(string propertyName, byte n);
        void Write(string propertyName, short n);
        void Write(string propertyName, ushort n);
        void Write(string propertyName, int n);
        void Write(string propertyName, uint n);
        void Write(string propertyName, long n);
        void Write(string propertyName, ulong n);
        void Write(string propertyName, double d);
        void Write(string propertyName, float f);
        void Write(string propertyName, string s);
        void Write(string propertyName, Type type);
        void Write(string propertyName, DateTime value);
        void Write(string propertyName, CultureInfo culture);
        void Write(string propertyName, Color color);
        void Write(string propertyName, Font font);
        void Write(string propertyName, Image image);

        void WriteEnum(string propertyName, ulong n, Type enumType);

        void WriteObject(string propertyName, object obj, Type type);

        void WriteCollection(string propertyName, ICollection collection, Type collectionType, Type itemType);

        void WriteArray(string propertyName, Array array, Type arrayType, Type itemType);
    }

    /// <summary>
    /// An object that saves and loads its own properties.
    /// </summary>
    [CLSCompliant(false)]
    public interface IPersistable
    {
        void Save(IPersistWriter writer);

        void Load(IPersistReader reader);
    }

    /// <summary>
    /// A collection whose items are stored with explicit indexes (for example a table stored by
    /// row and column) instead of by position.
    /// </summary>
    public interface IListPersist
    {
        /// <summary>
        /// Returns how many indexes address an item, and their attribute names.
        /// </summary>
        int GetIndexes(out string[] names);

        /// <summary>
        /// Gives the indexes of an enumerated item and the value to store for it. A null item
        /// asks only whether the list uses indexes: indexes is null when it does not.
        /// </summary>
        void EnumeratedItemToIndex(object item, out int[] indexes, out object value);

        object ItemFromIndex(int[] indexes);

        void SetItem(int[] indexes, object item);

        void Clear();
    }

    /// <summary>
    /// An object whose PropertyManager state (set and dirty flags), and that of the containers
    /// nested in it, can be saved to and restored from a side stream.
    /// </summary>
    [CLSCompliant(false)]
    public interface IPropertyManagerContainer
    {
        void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty);

        void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations);

        void ResetDirty();

        void MakeSetDirty();
    }

    /// <summary>
    /// A collection that records its insert, remove and swap operations so that a later load can
    /// replay them over the items it already holds.
    /// </summary>
    public interface ITraceableCollection
    {
        void AdjustToOperations();

        void ClearOperations();

        void Swap(int index, int index2);
    }
}
