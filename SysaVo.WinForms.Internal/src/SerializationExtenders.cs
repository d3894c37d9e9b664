/*
 * Converts System.Drawing geometry, TimeSpan, point arrays, values of arbitrary type and
 * dictionaries to and from named elements of an IPersistWriter and IPersistReader. Each Write
 * method opens an element named after the property, writes child values and closes it. The
 * matching Read opens the same element, reads the same children and closes it, returning whether
 * data was found. Composite types reuse simpler overloads: rectangles nest a point and a size, and
 * dictionaries store keys and values through WriteGeneric, which dispatches on TypeCode and type.
 * Write and Read layouts must stay in step, because a reader finds data only under the writer's
 * names.
 */
using System;
using System.Globalization;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;

namespace SysaVo.WinForms.Internal {
    /// <summary>
    /// Each Read overload expects the layout written by the Write overload for the same value type.
    /// When OpenElement reports the named element absent, the method returns false without calling
    /// CloseElement, so open and close calls on the reader stay balanced.
    /// </summary>
    [CLSCompliant(false)]
    public static class SerializationExtenders {
        // Size
        public static void Write(this IPersistWriter writer, string propertyName, Size size) {
            // Stored as an element named propertyName with Width and Height children; both are
            // written even when zero.
            writer.OpenElement(propertyName);
            writer.Write("Width", size.Width);
            writer.Write("Height", size.Height);
            writer.CloseElement();
        }
        /// <summary>
        /// Only children that are present replace fields of size, so the caller's value acts as the
        /// default: with size 10x20 and only Width=5 stored, size becomes 5x20 and the method
        /// returns true. It returns false when the element or both children are missing.
        /// </summary>
        public static bool Read(this IPersistReader reader, string propertyName, ref Size size) {
            if(reader.OpenElement(propertyName)) {
                int width = 0, height = 0;
                bool widthRead = reader.Read("Width", ref width);
                if(widthRead)
                    size.Width = width;
                bool heightRead = reader.Read("Height", ref height);
                if(heightRead)
                    size.Height = height;
                // CloseElement runs only inside the branch where OpenElement succeeded, which
                // keeps the reader's nesting balanced.
                reader.CloseElement();
                return widthRead || heightRead;
            }
            return false;
        }
        // SizeF
        public static void Write(this IPersistWriter writer, string propertyName, SizeF size) {
            // Same layout as the Size overload, with float children.
            writer.OpenElement(propertyName);
            writer.Write("Width", size.Width);
            writer.Write("Height", size.Height);
            writer.CloseElement();
        }
        /// <summary>
        /// Same partial-update rule as the Size overload, with float components.
        /// </summary>
        public static bool Read(this IPersistReader reader, string propertyName, ref SizeF size) {
            if(reader.OpenElement(propertyName)) {
                float width = 0, height = 0;
                bool widthRead = reader.Read("Width", ref width);
                if(widthRead)
                    size.Width = width;
                bool heightRead = reader.Read("Height", ref height);
                if(heightRead)
                    size.Height = height;
                reader.CloseElement();
                return widthRead || heightRead;
            }
            return false;
        }
        // Point
        public static void Write(this IPersistWriter writer, string propertyName, Point point) {
            // Stored as X and Y children under propertyName.
            writer.OpenElement(propertyName);
            writer.Write("X", point.X);
            writer.Write("Y", point.Y);
            writer.CloseElement();
        }
        /// <summary>
        /// A missing X or Y leaves that coordinate of point unchanged; the result is true if at
        /// least one coordinate was found.
        /// </summary>
        public static bool Read(this IPersistReader reader, string propertyName, ref Point point) {
            if(reader.OpenElement(propertyName)) {
                int x = 0, y = 0;
                bool xRead = reader.Read("X", ref x);
                if(xRead)
                    point.X = x;
                bool yRead = reader.Read("Y", ref y);
                if(yRead)
                    point.Y = y;
                reader.CloseElement();
                return xRead || yRead;
            }
            return false;
        }
        // PointF
        public static void Write(this IPersistWriter writer, string propertyName, PointF point) {
            // Same layout as the Point overload, with float children.
            writer.OpenElement(propertyName);
            writer.Write("X", point.X);
            writer.Write("Y", point.Y);
            writer.CloseElement();
        }
        /// <summary>
        /// Same partial-update rule as the Point overload, with float components.
        /// </summary>
        public static bool Read(this IPersistReader reader, string propertyName, ref PointF point) {
            if(reader.OpenElement(propertyName)) {
                float x = 0, y = 0;
                bool xRead = reader.Read("X", ref x);
                if(xRead)
                    point.X = x;
                bool yRead = reader.Read("Y", ref y);
                if(yRead)
                    point.Y = y;
                reader.CloseElement();
                return xRead || yRead;
            }
            return false;
        }
        // Rectangle
        public static void Write(this IPersistWriter writer, string propertyName, Rectangle rect) {
            // Nests two elements, so the rectangle at (1,2) with size 30x40 is stored as Location
            // with X=1 and Y=2, then Size with Width=30 and Height=40.
            writer.OpenElement(propertyName);
            Write(writer, "Location", rect.Location);
            Write(writer, "Size", rect.Size);
            writer.CloseElement();
        }
        public static bool Read(this IPersistReader reader, string propertyName, ref Rectangle rect) {
            if(reader.OpenElement(propertyName)) {
                // The nested reads start from zero rather than from rect, so a Location element
                // holding only X sets the location's Y to 0. A Location element that is missing
                // entirely keeps rect's old position.
                Point location = new Point();
                Size size = new Size();
                bool locationRead = Read(reader, "Location", ref location);
                if(locationRead)
                    rect.Location = location;
                bool sizeRead = Read(reader, "Size", ref size);
                if(sizeRead)
                    rect.Size = size;
                reader.CloseElement();
                return locationRead || sizeRead;
            }
            return false;
        }
        // RectangleF
        public static void Write(this IPersistWriter writer, string propertyName, RectangleF rect) {
            // Same nesting as the Rectangle overload, using the PointF and SizeF overloads.
            writer.OpenElement(propertyName);
            Write(writer, "Location", rect.Location);
            Write(writer, "Size", rect.Size);
            writer.CloseElement();
        }
        /// <summary>
        /// Same rules as the Rectangle read: each part starts from zero and replaces rect's part
        /// only when found.
        /// </summary>
        public static bool Read(this IPersistReader reader, string propertyName, ref RectangleF rect) {
            if(reader.OpenElement(propertyName)) {
                PointF location = new PointF();
                SizeF size = new SizeF();
                bool locationRead = Read(reader, "Location", ref location);
                if(locationRead)
                    rect.Location = location;
                bool sizeRead = Read(reader, "Size", ref size);
                if(sizeRead)
                    rect.Size = size;
                reader.CloseElement();
                return locationRead || sizeRead;
            }
            return false;
        }
        // TimeSpan
        public static void Write(this IPersistWriter writer, string propertyName, TimeSpan timeSpan) {
            writer.OpenElement(propertyName);
            // Stored as a single Value child holding the tick count; one second is 10,000,000
            // ticks.
            writer.Write("Value", timeSpan.Ticks);
            writer.CloseElement();
        }
        public static bool Read(this IPersistReader reader, string propertyName, ref TimeSpan timeSpan) {
            if(reader.OpenElement(propertyName)) {
                bool result = true;
                // ticks starts at 0, so once the element exists timeSpan is replaced and the
                // method returns true; a missing Value child gives TimeSpan.Zero.
                long ticks = 0;
                reader.Read("Value", ref ticks);
                timeSpan = new TimeSpan(ticks);
                reader.CloseElement();
                return result;
            }
            return false;
        }
        // Point[]
        public static void Write(this IPersistWriter writer, string propertyName, Point[] pointArray) {
            writer.OpenElement(propertyName);
            // A null array is recorded as Exists=false with no count or items, so a reader can
            // tell null from empty.
            bool exists = pointArray != null;
            writer.Write("Exists", exists);
            if(exists) {
                int count = pointArray.Length;
                // The count is written with a null name, and Read fetches it with the same null
                // name, so both sides must keep that pairing.
                writer.Write(null, count);
                // Each point goes into its own element named by its index, "0", "1", and so on,
                // using the Point overload.
                for(int i = 0; i < count; i++)
                    Write(writer, i.ToString(), pointArray[i]
                    );
            }
            writer.CloseElement();
        }
        public static bool Read(this IPersistReader reader, string propertyName, ref Point[] pointArray) {
            if(reader.OpenElement(propertyName)) {
                // result holds the stored Exists flag and becomes the return value; it stays false
                // if Exists is missing.
                bool result = false;
                reader.Read("Exists", ref result);
                if(result) {
                    int count = 0;
                    if(reader.Read(null, ref count)) {
                        // Only a positive count allocates a new array; a count of 0 leaves
                        // pointArray as the caller passed it. Example: Exists=true and count 3
                        // give a new Point[3] filled from elements "0", "1" and "2".
                        if(count > 0) {
                            pointArray = new Point[count];
                            for(int i = 0; i < count; i++) {
                                // Each slot starts at (0,0), so a missing or partial index element
                                // leaves that slot at the origin or with one coordinate zero.
                                Point point = new Point();
                                Read(reader, i.ToString(), ref point);
                                pointArray[i] = point;
                            }
                        }
                    }
                }
                reader.CloseElement();
                return result;
            }
            return false;
        }
        // PointF[]
        public static void Write(this IPersistWriter writer, string propertyName, PointF[] pointArray) {
            // Same layout as the Point[] overload, with PointF elements.
            writer.OpenElement(propertyName);
            bool exists = pointArray != null;
            writer.Write("Exists", exists);
            if(exists) {
                int count = pointArray.Length;
                writer.Write(null, count);
                for(int i = 0; i < count; i++)
                    Write(writer, i.ToString(), pointArray[i]
                    );
            }
            writer.CloseElement();
        }
        public static bool Read(this IPersistReader reader, string propertyName, ref PointF[] pointArray) {
            // Same rules as the Point[] read: the Exists flag is returned and only a positive
            // count replaces the array.
            if(reader.OpenElement(propertyName)) {
                bool result = false;
                reader.Read("Exists", ref result);
                if(result) {
                    int count = 0;
                    if(reader.Read(null, ref count)) {
                        if(count > 0) {
                            pointArray = new PointF[count];
                            for(int i = 0; i < count; i++) {
                                PointF point = new PointF();
                                Read(reader, i.ToString(), ref point);
                                pointArray[i] = point;
                            }
                        }
                    }
                }
                reader.CloseElement();
                return result;
            }
            return false;
        }
        // GenericSerializable
        public static void Write(this IPersistWriter writer, string propertyName, object value, Type type, TypeCode typeCode) {
            // Dispatches first on typeCode. Primitive codes write directly, and Empty and DBNull
            // write nothing. Object, and any code not listed, falls through to the type checks
            // below, which are tried in order.
            switch(typeCode) {
                case TypeCode.Empty:
                case TypeCode.DBNull:
                    break;
                case TypeCode.Object:
                default:
                    // Font and Point are matched by exact type, so subclasses do not match. The
                    // Image check below uses IsAssignableFrom, so Bitmap and other derived types
                    // are matched.
                    if((type == typeof(Font))) {
                        writer.Write(propertyName, (Font)value);
                    } else if((type == typeof(Point))) {
                        Write(writer, propertyName, (Point)value);
                    } else if(type.IsArray) {
                        writer.WriteArray(propertyName, (Array)value, type, ((type != null) ? type.GetElementType() : null));
                    } else if(type.IsEnum) {
                        // Enum values are widened to ulong. Enums based on ulong convert directly;
                        // all others go through long and an unchecked cast. A value of 3 is stored
                        // as 3, and a value of -1 is stored as 18446744073709551615.
                        writer.WriteEnum(propertyName, (Type.GetTypeCode(Enum.GetUnderlyingType(type)) == TypeCode.UInt64) ? Convert.ToUInt64(value) : unchecked((ulong)Convert.ToInt64(value)), type);
                    } else if(typeof(System.Collections.ICollection).IsAssignableFrom(type)) {
                        // Other collections go to WriteCollection. GetElementType returns null for
                        // types that are not arrays, so the element type passed here is usually
                        // null.
                        writer.WriteCollection(propertyName, (System.Collections.ICollection)value, type, type.GetElementType());
                    } else if((type == typeof(System.Globalization.CultureInfo))) {
                        writer.Write(propertyName, (System.Globalization.CultureInfo)value);
                    } else if((type == typeof(TimeSpan))) {
                        Write(writer, propertyName, (TimeSpan)value);
                    } else if((type == typeof(Color))) {
                        writer.Write(propertyName, (Color)value);
                    } else if((type == typeof(PointF))) {
                        Write(writer, propertyName, (PointF)value);
                    } else if(typeof(System.Drawing.Image).IsAssignableFrom(type)) {
                        writer.Write(propertyName, (Image)value);
                    } else {
                        // Any remaining type goes to WriteObject with the value and its declared
                        // type.
                        writer.WriteObject(propertyName, value, type);
                    }
                    break;
                case TypeCode.Boolean:
                    writer.Write(propertyName, (bool)value);
                    break;
                case TypeCode.Char:
                    // A char is stored as its UTF-16 code unit, for example 'A' as 65; the Char
                    // case in Read casts it back.
                    writer.Write(propertyName, (ushort)(char)value);
                    break;
                case TypeCode.SByte:
                    // An sbyte is stored as its byte bit pattern, so -1 is written as 255.
                    writer.Write(propertyName, (byte)((sbyte)value));
                    break;
                case TypeCode.Byte:
                    writer.Write(propertyName, (byte)value);
                    break;
                case TypeCode.Int16:
                    writer.Write(propertyName, (short)value);
                    break;
                case TypeCode.UInt16:
                    writer.Write(propertyName, (ushort)value);
                    break;
                case TypeCode.Int32:
                    writer.Write(propertyName, (int)value);
                    break;
                case TypeCode.UInt32:
                    writer.Write(propertyName, (uint)value);
                    break;
                case TypeCode.Int64:
                    writer.Write(propertyName, (long)value);
                    break;
                case TypeCode.UInt64:
                    writer.Write(propertyName, (ulong)value);
                    break;
                case TypeCode.Single:
                    writer.Write(propertyName, (float)value);
                    break;
                case TypeCode.Double:
                    writer.Write(propertyName, (double)value);
                    break;
                case TypeCode.Decimal:
                    // A decimal is converted to double here, and the Decimal case in Read converts
                    // the double back to decimal.
                    writer.Write(propertyName, (double)((decimal)value));
                    break;
                case TypeCode.DateTime:
                    writer.Write(propertyName, (DateTime)value);
                    break;
                case TypeCode.String:
                    writer.Write(propertyName, (string)value);
                    break;
            }
        }
        public static object Read(this IPersistReader reader, string propertyName, object value, Type type, TypeCode typeCode, out bool wasRead) {
            // Mirrors the generic Write dispatch. value is returned unchanged unless the matching
            // read reports success, so the incoming value serves as the fallback. Empty and DBNull
            // yield null and set wasRead to true, matching Write, which stores nothing for them.
            wasRead = false;
            switch(typeCode) {
                case TypeCode.Empty:
                case TypeCode.DBNull:
                    value = null;
                    wasRead = true;
                    break;
                case TypeCode.Object:
                default:
                    if((type == typeof(Font))) {
                        Font fontValue = null;
                        wasRead = reader.Read(propertyName, ref fontValue);
                        if(wasRead)
                            value = fontValue;
                    } else if((type == typeof(Point))) {
                        Point pointValue = new Point();
                        wasRead = Read(reader, propertyName, ref pointValue);
                        if(wasRead)
                            value = pointValue;
                    } else if(type.IsArray) {
                        // The current value is passed to ReadArray, as it is to ReadCollection and
                        // ReadObject below, together with the type information.
                        Array arrayValue = reader.ReadArray(propertyName, (Array)value, type, ((type != null) ? type.GetElementType() : null), out wasRead);
                        if(wasRead)
                            value = arrayValue;
                    } else if(type.IsEnum) {
                        // ReadEnum yields the ulong form written by WriteEnum, and Enum.ToObject
                        // turns that number back into a value of the enum type.
                        ulong enumValue = reader.ReadEnum(propertyName, type, out wasRead);
                        if(wasRead)
                            value = Enum.ToObject(type, enumValue);
                    } else if(typeof(System.Collections.ICollection).IsAssignableFrom(type)) {
                        System.Collections.ICollection collectionValue = reader.ReadCollection(propertyName, (System.Collections.ICollection)value, type, type.GetElementType(), out wasRead);
                        if(wasRead)
                            value = collectionValue;
                    } else if((type == typeof(System.Globalization.CultureInfo))) {
                        System.Globalization.CultureInfo cultureValue = null;
                        wasRead = reader.Read(propertyName, ref cultureValue);
                        if(wasRead)
                            value = cultureValue;
                    } else if((type == typeof(TimeSpan))) {
                        TimeSpan timeSpanValue = new TimeSpan();
                        wasRead = Read(reader, propertyName, ref timeSpanValue);
                        if(wasRead)
                            value = timeSpanValue;
                    } else if((type == typeof(Color))) {
                        Color colorValue = Color.Empty;
                        wasRead = reader.Read(propertyName, ref colorValue);
                        if(wasRead)
                            value = colorValue;
                    } else if((type == typeof(PointF))) {
                        PointF pointFValue = new PointF();
                        wasRead = Read(reader, propertyName, ref pointFValue);
                        if(wasRead)
                            value = pointFValue;
                    } else if(typeof(System.Drawing.Image).IsAssignableFrom(type)) {
                        Image imageValue = null;
                        wasRead = reader.Read(propertyName, ref imageValue);
                        if(wasRead)
                            value = imageValue;
                    } else {
                        object objectValue = reader.ReadObject(propertyName, value, type, out wasRead);
                        if(wasRead)
                            value = objectValue;
                    }
                    break;
                case TypeCode.Boolean:
                    bool boolValue = false;
                    wasRead = reader.Read(propertyName, ref boolValue);
                    if(wasRead)
                        value = boolValue;
                    break;
                case TypeCode.Char:
                    ushort charValue = 0;
                    wasRead = reader.Read(propertyName, ref charValue);
                    if(wasRead)
                        value = (char)charValue;
                    break;
                case TypeCode.SByte:
                    byte sbyteValue = (byte)0;
                    wasRead = reader.Read(propertyName, ref sbyteValue);
                    if(wasRead)
                        value = sbyteValue;
                    break;
                case TypeCode.Byte:
                    byte byteValue = (byte)0;
                    wasRead = reader.Read(propertyName, ref byteValue);
                    if(wasRead)
                        value = byteValue;
                    break;
                case TypeCode.Int16:
                    short shortValue = (short)0;
                    wasRead = reader.Read(propertyName, ref shortValue);
                    if(wasRead)
                        value = shortValue;
                    break;
                case TypeCode.UInt16:
                    ushort ushortValue = new ushort();
                    wasRead = reader.Read(propertyName, ref ushortValue);
                    if(wasRead)
                        value = ushortValue;
                    break;
                case TypeCode.Int32:
                    int intValue = 0;
                    wasRead = reader.Read(propertyName, ref intValue);
                    if(wasRead)
                        value = intValue;
                    break;
                case TypeCode.UInt32:
                    uint uintValue = (uint)0;
                    wasRead = reader.Read(propertyName, ref uintValue);
                    if(wasRead)
                        value = uintValue;
                    break;
                case TypeCode.Int64:
                    long longValue = (long)0;
                    wasRead = reader.Read(propertyName, ref longValue);
                    if(wasRead)
                        value = longValue;
                    break;
                case TypeCode.UInt64:
                    ulong ulongValue = (ulong)0;
                    wasRead = reader.Read(propertyName, ref ulongValue);
                    if(wasRead)
                        value = ulongValue;
                    break;
                case TypeCode.Single:
                    float floatValue = (float)0.0;
                    wasRead = reader.Read(propertyName, ref floatValue);
                    if(wasRead)
                        value = floatValue;
                    break;
                case TypeCode.Double:
                    double doubleValue = (double)0.0;
                    wasRead = reader.Read(propertyName, ref doubleValue);
                    if(wasRead)
                        value = doubleValue;
                    break;
                case TypeCode.Decimal:
                    // Decimals were written as doubles, so a double is read and cast to decimal
                    // before boxing.
                    double decimalValue = (double)0.0;
                    wasRead = reader.Read(propertyName, ref decimalValue);
                    if(wasRead)
                        value = (decimal)decimalValue;
                    break;
                case TypeCode.DateTime:
                    DateTime dateTimeValue = new DateTime();
                    wasRead = reader.Read(propertyName, ref dateTimeValue);
                    if(wasRead)
                        value = dateTimeValue;
                    break;
                case TypeCode.String:
                    string stringValue = null;
                    wasRead = reader.Read(propertyName, ref stringValue);
                    if(wasRead)
                        value = stringValue;
                    break;
            }
            return value;
        }
        public static void WriteGeneric(this IPersistWriter writer, string propertyName, object value, Type type) {
            // When no type is given, the runtime type of a non-null value is recorded under
            // propertyName + "_Type", for example "Key_Type", so ReadGeneric can recover it.
            bool isNotNull = false;
            if((type == null)) {
                if(isNotNull = value != null) {
                    type = value.GetType();
                    writer.Write(propertyName + "_Type", type);
                }
            }
            // A null value with a null type gives Type.GetTypeCode(null), which is TypeCode.Empty,
            // so nothing more is written.
            Write(writer, propertyName, value, type, Type.GetTypeCode(type));
        }
        public static object ReadGeneric(this IPersistReader reader, string propertyName, Type type, object value, out bool wasRead) {
            // Without a caller-supplied type, the type comes from the "_Type" element written by
            // WriteGeneric. If that element is absent, type stays null, its TypeCode is Empty, and
            // the result is null with wasRead set to true.
            if(type == null) {
                reader.Read(propertyName + "_Type", ref type);
            }
            value = Read(reader, propertyName, value, type, Type.GetTypeCode(type), out wasRead);
            return value;
        }
        public static void WriteDictionary(this IPersistWriter writer, string propertyName, IDictionary dictionary, Type keyType, Type valueType) {
            // Count -1 marks a null dictionary. Otherwise Count holds the number of entries, and
            // Items holds Item0, Item1 and so on, each with a Key and a Value element.
            writer.OpenElement(propertyName);
            if(dictionary == null) {
                writer.Write("Count", -1);
            } else {
                writer.Write("Count", dictionary.Count);
                writer.OpenElement("Items");
                int count = 0;
                foreach(object key in dictionary.Keys) {
                    // Items are numbered in the enumeration order of Keys, starting at 0 and
                    // rising by one.
                    writer.OpenElement(string.Format("Item{0}", count));
                    object value = dictionary[key];
                    // Keys and values go through WriteGeneric, so when keyType or valueType is
                    // null, each entry also carries Key_Type or Value_Type with the runtime type.
                    writer.WriteGeneric("Key", key, keyType);
                    writer.WriteGeneric("Value", value, valueType);
                    writer.CloseElement();
                    count++;
                }
                writer.CloseElement();
            }
            writer.CloseElement();
        }
        public static IDictionary ReadDictionary(this IPersistReader reader, string propertyName, IDictionary dictionary, Type keyType, Type valueType, out bool wasRead) {
            wasRead = true;
            int count = 0;
            // If the element is absent, the passed dictionary is returned untouched and wasRead is
            // false.
            if(!reader.OpenElement(propertyName)) {
                wasRead = false;
                return dictionary;
            }
            // count stays 0 if Count is missing, which leads to an empty dictionary below rather
            // than null.
            reader.Read("Count", ref count);
            if(count < 0) {
                dictionary = null;
            } else {
                // A new Dictionary<keyType, valueType> is built by reflection only when the caller
                // passed none. MakeGenericType needs both types to be non-null here.
                if((dictionary == null)) {
                    Type dictionaryType = typeof(Dictionary<,>).MakeGenericType(new Type[] {
                    keyType,
                    valueType}
                    );
                    dictionary = (IDictionary)Activator.CreateInstance(dictionaryType);
                } else if((reader.Style & PersistableStyle.KeepOldValues) == 0) {
                    // An existing dictionary is emptied unless the reader's Style includes
                    // KeepOldValues. With that flag, entries that are read overwrite matching keys
                    // and all other entries stay.
                    dictionary.Clear();
                }
                reader.OpenElement("Items");
                // Items are read by index name, so the loop relies on the writer having numbered
                // them consecutively from Item0 to Item(count-1).
                for(int i = 0; (i < count); i++) {
                    reader.OpenElement(string.Format("Item{0}", i));
                    object key = reader.ReadGeneric("Key", keyType, null, out wasRead);
                    object val = reader.ReadGeneric("Value", valueType, null, out wasRead);
                    // Assigning through the indexer means a key read twice keeps the later value
                    // instead of throwing.
                    dictionary[key] = val;
                    reader.CloseElement();
                }
                reader.CloseElement();
            }
            reader.CloseElement();
            return dictionary;
        }
    }
}
