/*
 * Reads back a positional binary stream of values and object graphs, one Read overload per value
 * kind, so every read must follow the exact order the data was written. Start must be called
 * first: it checks the signature and reads the header, which sets the style, main assembly name
 * and old namespace used later. Fonts, types, assemblies and persistable objects are stored as a
 * long instance id. Id 0 means null, and an id already in readerCache returns the same rebuilt
 * instance. FindObject creates or reuses an instance and calls IPersistable.Load, which reads the
 * object's fields back through this same reader. Collection and array items are each read by the
 * private ReadObject, which hands off to SerializationExtenders.Read.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Diagnostics;
using System.Reflection;
using System.Resources;
using System.CodeDom;
using System.Drawing;
using System.Drawing.Design;

namespace SysaVo.WinForms.Internal {
	[CLSCompliant(false)]
	public sealed class PersistBinaryRead : PersistBinaryBase, IPersistReader {

		private BinaryReader reader;
		/// <summary>
		/// Maps stream instance ids to objects already rebuilt: fonts, types, assemblies and
		/// persistable objects. One table serves every kind, and Dictionary.Add throws on a
		/// duplicate id.
		/// </summary>
		private Dictionary<long, object> readerCache;
		/// <summary>
		/// Namespace prefix taken from the header in Start; ReadType swaps it for MainNamespace on
		/// types from the main assembly.
		/// </summary>
		private string oldNamespace;
		private bool matchAssembly;

		#region Init

		public PersistBinaryRead(Stream stream)
			: this(new BinaryReader(stream)) {
		}

		public PersistBinaryRead(BinaryReader reader) {
			// Defaults to matching assemblies.
			this.MatchAssembly = true;
			this.reader = reader;
			this.readerCache = new Dictionary<long, object>();
		}

		#endregion

		#region Properties

		public bool MatchAssembly {
			get {
				return matchAssembly;
			}
			set {
				matchAssembly = value;
			}
		}


		#endregion

		#region Read Single Value

		/// <summary>
		/// The binary format is positional, so propertyName is ignored by the primitive overloads,
		/// and each of them returns true.
		/// </summary>
		public bool Read(string propertyName, ref bool value) {
			value = reader.ReadBoolean();
			return true;
		}

		public bool Read(string propertyName, ref byte value) {
			value = reader.ReadByte();
			return true;
		}

		public bool Read(string propertyName, ref short value) {
			value = reader.ReadInt16();
			return true;
		}

		public bool Read(string propertyName, ref ushort value) {
			value = reader.ReadUInt16();
			return true;
		}

		public bool Read(string propertyName, ref int value) {
			value = reader.ReadInt32();
			return true;
		}

		public bool Read(string propertyName, ref uint value) {
			value = reader.ReadUInt32();
			return true;
		}

		public bool Read(string propertyName, ref long value) {
			value = reader.ReadInt64();
			return true;
		}

		public bool Read(string propertyName, ref ulong value) {
			value = reader.ReadUInt64();
			return true;
		}

		public bool Read(string propertyName, ref double value) {
			value = reader.ReadDouble();
			return true;
		}

		public bool Read(string propertyName, ref float value) {
			value = reader.ReadSingle();
			return true;
		}

		public bool Read(string propertyName, ref string value) {
			// The flag byte lets null be told apart from an empty string: 0 means null, and any
			// other value means a length-prefixed string follows.
			byte flag = reader.ReadByte();
			if (flag == 0) {
				value = null;
			}
			else {
				value = reader.ReadString();
			}
			return true;
		}

		public bool Read(string propertyName, ref Type value) {
			value = this.ReadType();
			return true;
		}

		public bool Read(string propertyName, ref Color value) {
			value = this.ReadColor();
			return true;
		}

		/// <summary>
		/// A font is stored as an instance id, and a cached id (or id 0, giving null) ends the
		/// read. Otherwise the data is a family-name count, that many flagged strings, a float size
		/// and the style as an 8-byte enum. Only the first family name is used, and the size is
		/// taken in points.
		/// </summary>
		public bool Read(string propertyName, ref Font value) {
			bool wasRead;
			long instance;
			object existing = this.ReadObject(out wasRead, out instance);
			if (wasRead) {
				value = (Font)existing;
				return true;
			}
			int noc = 0;
			Read(propertyName, ref noc);
			string[] fonts = new string[noc];
			for (int i = 0; i < noc; i++) {
				Read(propertyName, ref fonts[i]);
			}
			float size = 0;
			Read(propertyName, ref size);
			bool styleWasRead;
			FontStyle style = (FontStyle)ReadEnum(propertyName, typeof(FontStyle), out styleWasRead);
			value = new Font(fonts[0], size, style, GraphicsUnit.Point);
			// Cached under its id, so later references to the same font return this instance
			// without reading its body again.
			readerCache.Add(instance, value);
			return true;
		}

		public bool Read(string propertyName, ref Image value) {
			// An Int32 byte count comes first: 0 means null, otherwise that many encoded image
			// bytes follow and Image.FromStream decodes them.
			int len = reader.ReadInt32();
			if (len == 0) {
				value = null;
			}
			else {
				byte[] buffer = new byte[len];
				reader.Read(buffer, 0, len);
				MemoryStream ms = new MemoryStream(buffer);
				value = Image.FromStream(ms);
			}
			return true;
		}

		public bool Read(string propertyName, ref DateTime value) {
			// The kind byte comes before the 8-byte tick count, which is the reverse of the
			// DateTime constructor's argument order.
			DateTimeKind kind = (DateTimeKind)reader.ReadByte();
			long ticks = reader.ReadInt64();
			value = new DateTime(ticks, kind);
			return true;
		}

		// Reads what PersistBinaryWrite.Write(string, CultureInfo) writes: the name (null for no
		// culture), then the four number format settings.
		public bool Read(string propertyName, ref System.Globalization.CultureInfo value) {
			string name = null;
			Read(propertyName, ref name);
			if (name == null) {
				value = null;
				return true;
			}
			string groupSeparator = null, currencySymbol = null;
			int negativePattern = 0, currencyNegativePattern = 0;
			Read(propertyName, ref groupSeparator);
			Read(propertyName, ref negativePattern);
			Read(propertyName, ref currencySymbol);
			Read(propertyName, ref currencyNegativePattern);
			// The named culture is built first, then its number format fields are overwritten with
			// the stored values.
			value = new System.Globalization.CultureInfo(name);
			value.NumberFormat.NumberGroupSeparator = groupSeparator;
			value.NumberFormat.NumberNegativePattern = negativePattern;
			value.NumberFormat.CurrencySymbol = currencySymbol;
			value.NumberFormat.CurrencyNegativePattern = currencyNegativePattern;
			return true;
		}

		/// <summary>
		/// Every enum is stored as 8 bytes whatever its underlying type; the caller casts the
		/// result, as the Font reader does with FontStyle.
		/// </summary>
		public ulong ReadEnum(string propertyName, Type enumType, out bool wasRead) {
			wasRead = true;
			return reader.ReadUInt64();
		}

		/// <summary>
		/// When type is null, the type is read from the stream. The OpenElement/CloseElement pair
		/// brackets the element even though the binary data holds no names.
		/// </summary>
		public object ReadObject(string propertyName, object reference, Type type, out bool wasRead) {
			wasRead = true;
			OpenElement(propertyName);
			bool found;
			object result = FindObject(propertyName, type, reference, out found);
			CloseElement();
			return result;
		}

		#endregion

		#region Read Arrays and Collections

		public ICollection ReadCollection(string propertyName, ICollection collection, Type collectionType, Type itemType, out bool wasRead) {
			wasRead = true;
			OpenElement(propertyName);
			bool found;
			// found is true when the id was already cached; its items were read the first time it
			// appeared, so they are not read again.
			collection = (ICollection)FindObject(propertyName, collectionType, collection, out found);
			if (collection != null && !found) {
				IListPersist listP = collection as IListPersist;
				if (listP != null) {
					this.ProcessTraceableIListPersistItems(listP, itemType);
				}
				else {
					this.ProcessIListItems((IList)collection, itemType);
				}
			}
			CloseElement();
			return collection;
		}

		public Array ReadArray(string propertyName, Array array, Type arrayType, Type itemType, out bool wasRead) {
			wasRead = true;
			OpenElement(propertyName);
			// A leading bool marks whether an array follows; false means nothing else was written
			// for it and null is returned.
			bool sizeMatch = reader.ReadBoolean();
			Array result = null;
			if (sizeMatch) {
				bool found;
				result = (Array)FindObject(propertyName, arrayType, array, out found);
				if (!found) {
					// A newly seen array is rebuilt by ProcessArray from the size and items that
					// follow.
					result = ProcessArray(arrayType, itemType);
				}
			}
			CloseElement();
			return result;
		}

		#endregion

		#region IPersistReader Members

		public bool Start(object mainObject, string signature) {
			// Compares the stream's first characters with the expected signature and returns false
			// at the first mismatch, before any header is read.
			int length = signature.Length;
			char[] chars = reader.ReadChars(length);
			for (int i = 0; i < length; i++) {
				if (chars[i] != signature[i]) {
					return false;
				}
			}
			Start(mainObject);
			// Header order: UInt16 version, an Int32 that is read and discarded, then the main
			// assembly name and the old namespace. A low version byte of 1 (for example 0x0201)
			// sets the Java style.
			ushort version = reader.ReadUInt16();
			reader.ReadInt32();
			if ((version & 0xff) == 1) {
				Style |= PersistableStyle.Java;
			}
			MainAssemblyName = reader.ReadString();
			oldNamespace = reader.ReadString();
			return true;
		}

		/// <summary>
		/// Does nothing, so the reader and its stream stay open and remain the caller's to close.
		/// </summary>
		public void Dispose() {
		}

		public BinaryReader Reader {
			get {
				return reader;
			}
		}

		#endregion

		#region Read Object

		/// <summary>
		/// Reads an instance id. Id 0 yields null with wasRead true, so callers stop. Otherwise
		/// wasRead is true only when the id is cached, and the caller then reads the body and
		/// caches the result under this id.
		/// </summary>
		private object ReadObject(out bool wasRead, out long instance) {
			instance = reader.ReadInt64();
			if (instance == 0L) {
				wasRead = true;
				return null;
			}
			object existing;
			wasRead = readerCache.TryGetValue(instance, out existing);
			return existing;
		}

		/// <summary>
		/// A type is stored as its id, then an assembly id. The assembly name follows only when
		/// that assembly id is new. Namespace and name strings come last.
		/// </summary>
		private Type ReadType() {
			bool wasRead; long instance; object existing = this.ReadObject(out wasRead, out instance);
			// If the Type has been persisted, will return the object
			if (wasRead)
				return (Type)existing;
			// If the object has not been persisted
			long referenceInstance = reader.ReadInt64();
			Assembly assembly = null;
			object existingAssembly;
			if (readerCache.TryGetValue(referenceInstance, out existingAssembly)) {
				assembly = (Assembly)existingAssembly;
			}
			else {
				string assemblyName = reader.ReadString();
				// An empty name or the stored main assembly name both map to the current
				// MainAssembly, so types survive a renamed main assembly.
				if (assemblyName.Length == 0 || assemblyName == MainAssemblyName) {
					assembly = MainAssembly;
				}
				else
					assembly = this.ResolveAssembly(assemblyName, true);
				readerCache.Add(referenceInstance, assembly);
			}
			Type result = null;

			string nameSpace = reader.ReadString();
			string name = reader.ReadString();
			if (assembly == MainAssembly) {
				// Replace changes every occurrence of oldNamespace. For example, with oldNamespace
				// "Old" and MainNamespace "New", "Old.Forms" becomes "New.Forms".
				nameSpace = nameSpace.Replace(oldNamespace, MainNamespace);
			}
			else
				nameSpace = SerializerBase.ResolveNamespace(nameSpace);

			string fullName = nameSpace.Length == 0 ? name : nameSpace + '.' + name;
			// An exact lookup by full name is tried first; if that fails, the fallback scans all
			// the assembly's types for an equal FullName.
			result = assembly.GetType(fullName);
			if (result == null) {
				Type[] types = assembly.GetTypes();
				for (int j = 0; j < types.Length; j++) {
					Type type = types[j];
					if (type.FullName == fullName) {
						result = type;
						break;
					}
				}
			}
			// An unresolved type is logged and returned as null without being cached.
			if (result == null) {
				TraceManager.TraceEvent(TraceEventType.Error, "Serializing: Type is null {0}{1}", nameSpace, name);
			}
			else {
				readerCache.Add(instance, result);
			}
			return result;
		}

		#endregion

		#region PersistableObject Support

		private object FindObject(string propertyName, Type type, object reference, out bool wasRead) {
			long instance;
			object existing = this.ReadObject(out wasRead, out instance);
			if (wasRead) return existing;
			// A null type means the object's type was written into the stream ahead of its body.
			if (type == null) {
				type = this.ReadType();
			}
			if (type == null) {
				return null;
			}
			// The caller's instance is reused only when its runtime type matches exactly.
			// Otherwise an uninitialized object is made, with CreateObjectDelegate passed in only
			// for types outside the main assembly.
			if (reference == null || reference.GetType() != type) {
				EventHandler create = null;
				if (type.Assembly != MainAssembly) {
					create = CreateObjectDelegate;
				}
				reference = SerializerBase.GetUninitializedObject(type, create, MainAssembly);
			}
			// Adds (Persist) Object to the cache table
			if (instance != 0L) {
				// The object is cached before Load runs, so references back to it read during Load
				// resolve to this same instance.
				readerCache.Add(instance, reference);
			}
			IPersistable persist = reference as IPersistable;
			if (persist != null) {
				persist.Load(this);
			}
			return reference;
		}

		#endregion

		#region List Support

		/// <summary>
		/// With KeepOldValues, existing items are kept and only those whose read result differs by
		/// reference are replaced. Extra items are appended, and surplus old items stay. Without
		/// it, the list is cleared, refilled, and a traceable list's recorded operations are
		/// cleared.
		/// </summary>
		private void ProcessIListItems(IList list, Type itemType) {
			bool sequential = (Style & PersistableStyle.KeepOldValues) != 0;
			TypeCode typeCode = itemType == null ? TypeCode.Object : Type.GetTypeCode(itemType);
			ITraceableCollection tc = list as ITraceableCollection;
			if (sequential) {
				if (tc != null) {
					tc.AdjustToOperations();
				}
			}
			else {
				list.Clear();
			}
			int count = reader.ReadInt32();
			for (int i = 0; i < count; i++) {
				object existing = null;
				// An exception from the indexer is swallowed, leaving existing null so a fresh
				// item is read.
				try {
					if (sequential && i < list.Count) {
						existing = list[i];
					}
				}
				catch {
				}
				object item = this.ReadObject(existing, itemType, typeCode);
				if (sequential) {
					if (item != existing) {
						if (i < list.Count) {
							list[i] = item;
						}
						else {
							list.Add(item);
						}
					}
				}
				else {
					list.Add(item);
				}
			}
			if (!sequential && tc != null) {
				tc.ClearOperations();
			}
		}

		/// <summary>
		/// Each item is preceded by its int[] index path, read as a sized array. A negative size
		/// gives a null path, and the item is skipped with no item data read. Items are stored
		/// through SetItem unless KeepOldValues is set and the same instance came back.
		/// </summary>
		private void ProcessTraceableIListPersistItems(IListPersist list, Type itemType) {
			bool sequential = (Style & PersistableStyle.KeepOldValues) != 0;
			TypeCode typeCode = itemType == null ? TypeCode.Object : Type.GetTypeCode(itemType);
			int[] listIndex;
			object firstItem;
			// The null argument asks for the first enumerated item's index, which decides whether
			// the list is used below.
			list.EnumeratedItemToIndex(null, out listIndex, out firstItem);
			ITraceableCollection tc = list as ITraceableCollection;
			if (sequential) {
				if (tc != null) {
					tc.AdjustToOperations();
				}
			}
			else {
				list.Clear();
			}
			if (listIndex == null) {
				list = null;
			}
			int count = reader.ReadInt32();
			for (int i = 0; i < count; i++) {
				object existing = null;
				bool hasIndex = true;
				try {
					listIndex = (int[])this.ProcessArray(typeof(int[]), typeof(int));
					if (listIndex == null) {
						hasIndex = false;
					}
					if (sequential) {
						existing = list.ItemFromIndex(listIndex);
					}
				}
				catch {
				}
				if (!hasIndex) {
					continue;
				}
				object item = this.ReadObject(existing, itemType, typeCode);
				if (!sequential || item != existing) {
					list.SetItem(listIndex, item);
				}
			}
			if (!sequential && tc != null) {
				tc.ClearOperations();
			}
		}

		#endregion

		#region Array Support

		/// <summary>
		/// An Int32 size comes first; a negative size means a null array.
		/// </summary>
		private Array ProcessArray(Type arrayType, Type itemType) {
			TypeCode typeCode = Type.GetTypeCode(itemType);
			int size = reader.ReadInt32();
			if (size < 0) {
				return null;
			}
			Array result = Array.CreateInstance(arrayType.GetElementType(), size);
			// Primitive type codes are read straight into typed arrays, replacing the instance
			// made by Array.CreateInstance. For DBNull, nothing is read and the default elements
			// are kept.
			switch (typeCode) {
				case TypeCode.DBNull:
				break;
				case TypeCode.Boolean: {
					bool[] ar = new bool[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadBoolean();
					}
					result = ar;
				}
				break;
				case TypeCode.SByte: {
					sbyte[] ar = new sbyte[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadSByte();
					}
					result = ar;
				}
				break;
				case TypeCode.Byte: {
					byte[] ar = new byte[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadByte();
					}
					result = ar;
				}
				break;
				case TypeCode.Char: {
					char[] ar = new char[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadChar();
					}
					result = ar;
				}
				break;
				case TypeCode.Int16: {
					short[] ar = new short[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadInt16();
					}
					result = ar;
				}
				break;
				case TypeCode.UInt16: {
					ushort[] ar = new ushort[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadUInt16();
					}
					result = ar;
				}
				break;
				case TypeCode.Int32: {
					int[] ar = new int[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadInt32();
					}
					result = ar;
				}
				break;
				case TypeCode.UInt32: {
					uint[] ar = new uint[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadUInt32();
					}
					result = ar;
				}
				break;
				case TypeCode.Int64: {
					long[] ar = new long[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadInt64();
					}
					result = ar;
				}
				break;
				case TypeCode.UInt64: {
					ulong[] ar = new ulong[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadUInt64();
					}
					result = ar;
				}
				break;
				case TypeCode.Single: {
					float[] ar = new float[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadSingle();
					}
					result = ar;
				}
				break;
				case TypeCode.Double: {
					double[] ar = new double[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadDouble();
					}
					result = ar;
				}
				break;
				case TypeCode.Decimal: {
					decimal[] ar = new decimal[size];
					for (int i = 0; i < size; i++) {
						ar[i] = reader.ReadDecimal();
					}
					result = ar;
				}
				break;
				case TypeCode.DateTime: {
					DateTime[] ar = new DateTime[size];
					for (int i = 0; i < size; i++) {
						Read( null, ref ar[i] );
					}
					result = ar;
				}
				break;
				case TypeCode.String: {
					string[] ar = new string[size];
					for (int i = 0; i < size; i++) {
						// Array strings carry no null flag, unlike the flagged Read(ref string)
						// overload.
						ar[i] = reader.ReadString();
					}
					result = ar;
				}
				break;
				// Type.GetTypeCode gives Empty for a null itemType, so each item then carries its
				// own type code in the stream.
				case TypeCode.Empty: {
					for (int i = 0; i < size; i++) {
						object o = this.ReadObject(null, itemType, TypeCode.Object);
						result.SetValue(o, i);
					}
				}
				break;
				default: {
					for (int i = 0; i < size; i++) {
						object o = this.ReadObject(null, itemType, typeCode);
						result.SetValue(o, i);
					}
				}
				break;
			}
			return result;
		}

		#endregion

		#region Core Support

		/// <summary>
		/// When no type is given, a type code byte precedes the item. For an Object code, a kind
		/// byte always follows: 1 means a Color, and otherwise an unknown type is read next.
		/// SerializationExtenders.Read then reads the value under the name "item".
		/// </summary>
		private object ReadObject(object mainObject, Type type, TypeCode code) {
			bool isObject = (object)type == null;
			if (isObject) {
				code = (TypeCode)reader.ReadByte();
			}
			if (code == TypeCode.Object) {
				byte kind = reader.ReadByte();
				if (kind == 1) {
					type = typeof(Color);
				}
				else if (isObject) {
					type = ReadType();
				}
			}
			bool unused;
			return SerializationExtenders.Read( this, "item", mainObject, type, code, out unused );
		}

		private Color ReadColor() {
			// An Int16 tag: -1 is followed by alpha, red, green and blue bytes, -2 means
			// Color.Empty, and any other value is a KnownColor number.
			short value = reader.ReadInt16();
			switch (value) {
				case -1: {
					byte a = reader.ReadByte();
					byte r = reader.ReadByte();
					byte g = reader.ReadByte();
					byte b = reader.ReadByte();
					// Zero alpha maps to Color.Transparent whatever the RGB bytes are; for example
					// 0,255,0,0 yields Transparent, not a clear red.
					if (a == 0) {
						return Color.Transparent;
					}
					return Color.FromArgb(a, r, g, b);
				}
				case -2: {
					return Color.Empty;
				}
				default: {
					return Color.FromKnownColor((KnownColor)value);
				}
			}
		}

		#endregion

	}
}
