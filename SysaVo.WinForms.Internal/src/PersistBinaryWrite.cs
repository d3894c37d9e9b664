/*
 * Writes values and object graphs to a binary stream in a fixed order with no field names, so a
 * reader must consume fields in exactly the order they were written. One ObjectIDGenerator is
 * shared by objects, fonts, types and assemblies: each reference is written as a long id, and its
 * contents follow only the first time that reference is seen, so repeated references and cycles
 * are written once. Start writes the header and must come first. WriteObject, WriteCollection and
 * WriteArray wrap their content in OpenElement and CloseElement and go through SaveObject, which
 * hands IPersistable objects back this writer so they can write their own fields.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Globalization;
using System.Runtime.Serialization;
using System.Drawing;
using System.Drawing.Imaging;

namespace SysaVo.WinForms.Internal
{
	[CLSCompliant(false)]
	public sealed class PersistBinaryWrite : PersistBinaryBase, IPersistWriter
	{
		public PersistBinaryWrite(Stream stream) : this(new BinaryWriter(stream))
		{
		}

		private BinaryWriter lb;
		/// <summary>
		/// Shared id table for every identity written here; ObjectIDGenerator never issues 0, so
		/// the 0 written for null cannot clash with a real id.
		/// </summary>
		private ObjectIDGenerator idg;

		public PersistBinaryWrite(BinaryWriter writer)
		{
			lb = writer;

			idg = new ObjectIDGenerator();
		}

		/// <summary>
		/// Each primitive overload ignores propertyName and writes only the raw BinaryWriter
		/// encoding of the value.
		/// </summary>
		public void Write(string propertyName, bool b)
		{
			lb.Write(b);
		}

		public void Write(string propertyName, byte n)
		{
			lb.Write(n);
		}

		public void Write(string propertyName, short n)
		{
			lb.Write(n);
		}

		public void Write(string propertyName, ushort n)
		{
			lb.Write(n);
		}

		public void Write(string propertyName, int n)
		{
			lb.Write(n);
		}

		public void Write(string propertyName, uint n)
		{
			lb.Write(n);
		}

		public void Write(string propertyName, long n)
		{
			lb.Write(n);
		}

		public void Write(string propertyName, ulong n)
		{
			lb.Write(n);
		}

		public void Write(string propertyName, double d)
		{
			lb.Write(d);
		}

		public void Write(string propertyName, float f)
		{
			lb.Write(f);
		}

		public void Write(string propertyName, string s)
		{
			// A one-byte flag comes first so null (flag 0, nothing more) can be told apart from an
			// empty string (flag 1 followed by a zero length prefix).
			byte isNotNullStringFlag = 0;
			if (s != null)
				isNotNullStringFlag = 1;

			lb.Write(isNotNullStringFlag);

			if (isNotNullStringFlag == 0)
				return;

			lb.Write(s);
		}

		public void Write(string propertyName, Type type)
		{
			SaveTypeInformation(type);
		}

		public void Write(string propertyName, DateTime value)
		{
			// Kind is stored as well as Ticks so Utc, Local and Unspecified values keep their kind
			// when read back.
			lb.Write((byte)value.Kind);
			lb.Write(value.Ticks);
		}

		public void Write(string propertyName, CultureInfo culture)
		{
			string cultureToSave = null;
			if (culture != null)
				cultureToSave = culture.Name;

			// The name goes through the nullable string writer, so a null culture writes only the
			// 0 flag; the invariant culture has a non-null empty name and still writes the four
			// format fields.
			Write(propertyName, cultureToSave);

			if (cultureToSave != null)
			{
				Write(propertyName, culture.NumberFormat.NumberGroupSeparator);
				Write(propertyName, culture.NumberFormat.NumberNegativePattern);
				Write(propertyName, culture.NumberFormat.CurrencySymbol);
				Write(propertyName, culture.NumberFormat.CurrencyNegativePattern);
			}
		}

		public void Write(string propertyName, Color color)
		{
			// A short marker picks the layout: -2 for empty, -1 followed by A, R, G, B bytes for
			// any other non-system colour, otherwise the KnownColor value alone.
			if (color.IsEmpty)
			{
				lb.Write((short)-2);
			}
			else if (color.IsSystemColor)
			{
				lb.Write((short)color.ToKnownColor());
			}
			else
			{
				lb.Write((short)-1);
				lb.Write(color.A);
				lb.Write(color.R);
				lb.Write(color.G);
				lb.Write(color.B);
			}
		}

		public void Write(string propertyName, Font font)
		{
			// A font already written emits only its id; on first occurrence an int version of 1,
			// name, size in points and style follow.
			if (WriteObjectIdentity(font))
			{
				FontStyle style = font.Style;
				string name = font.Name;
				int version = 1;
				float sizeInPoints = font.SizeInPoints;

				Write(propertyName, version);
				Write(propertyName, name);
				Write(propertyName, sizeInPoints);
				WriteEnum(propertyName, (uint)style, typeof(FontStyle));
			}
		}

		public void Write(string propertyName, Image image)
		{
			// A zero length marks a null image; otherwise the encoded bytes follow their length
			// prefix.
			if (image == null)
				lb.Write((int)0);
			else
			{
				MemoryStream ms = new MemoryStream();
				try
				{
					image.Save(ms, image.RawFormat);
				}
				catch (ArgumentException)
				{
					image.Save(ms, ImageFormat.Png);
				}
				catch (System.Runtime.InteropServices.COMException)
				{
					image.Save(ms, ImageFormat.Png);
				}

				byte[] buffer = ms.ToArray();

				lb.Write(buffer.Length);
				lb.Write(buffer);
			}
		}

		public void WriteEnum(string propertyName, ulong n, Type enumType)
		{
			// enumType is ignored; every enum is widened to an 8-byte ulong.
			lb.Write(n);
		}

		public void WriteObject(string propertyName, object obj, Type type)
		{
			OpenElement(propertyName);
			SaveObject(obj, type);
			CloseElement();
		}

		public void WriteCollection(string propertyName, ICollection collection, Type collectionType, Type itemType)
		{
			OpenElement(propertyName);

			// Items are written only on the collection's first occurrence; a repeated collection
			// leaves just its id inside the element.
			if (SaveObject(collection, collectionType))
			{
				SaveCollection(collection, collectionType, itemType);
			}

			CloseElement();
		}

		public void WriteArray(string propertyName, Array array, Type arrayType, Type itemType)
		{
			OpenElement(propertyName);

			// Arrays write a bool before the identity, so a null array writes false and no id,
			// unlike objects, which use the 0 id.
			bool isNotNull = array != null;
			lb.Write(isNotNull);
			if (isNotNull)
			{
				if (SaveObject(array, arrayType))
				{
					SaveArrayItems(array, itemType);
				}
			}
			CloseElement();
		}

		public bool Start(object mainObject, string signature)
		{
			ushort version = 0;
			int flags = 0;
			// The signature is written as raw chars with no length prefix, so the reader must
			// already know its length; version 0 and flags 0 follow.
			lb.Write(signature.ToCharArray());
			lb.Write(version);
			lb.Write(flags);
			// The base start runs before MainAssemblyName and MainNamespace are written, since
			// those values follow it in the header.
			base.Start(mainObject);
			lb.Write(MainAssemblyName);
			lb.Write(MainNamespace);
			return true;
		}

		public void Dispose()
		{
			// Only flushes; the underlying writer and stream stay open for the caller.
			lb.Flush();
		}

		public BinaryWriter Writer
		{
			get
			{
				return lb;
			}
		}

		/*
		 * Helper methods.
		 */

		private bool SaveObject(object obj, Type type)
		{
			// Returns false for null or for an object already written, so callers skip writing its
			// contents a second time.
			if (!WriteObjectIdentity(obj))
				return false;

			// Type information is written only when the caller has no declared type to rely on.
			if (type == null)
				SaveTypeInformation(obj.GetType());

			IPersistable persistable = obj as IPersistable;
			if (persistable != null)
				persistable.Save(this);

			return true;
		}

		private bool WriteObjectIdentity(object obj)
		{
			if (obj == null)
			{
				lb.Write((long)0);
				return false;
			}

			bool firstOccurance;

			long savedId = idg.GetId(obj, out firstOccurance);
			lb.Write(savedId);

			return firstOccurance;
		}

		private bool SaveTypeInformation(Type type)
		{
			bool firstOccurance;

			long savedId = idg.GetId(type, out firstOccurance);
			lb.Write(savedId);

			if (!firstOccurance)
				return false;

			Assembly typeAssembly = type.Assembly;
			long ID_I = idg.GetId(typeAssembly, out firstOccurance);
			lb.Write(ID_I);

			if (firstOccurance)
			{
				if (typeAssembly == MainAssembly)
					lb.Write(string.Empty);
				else
					lb.Write(typeAssembly.GetName().Name);
			}

			string ns = type.Namespace ?? string.Empty;
			// Strips the namespace and its dot, so nested types keep their "Outer+Inner" form. A
			// type with no namespace writes an empty namespace and its full name.
			string name = ns.Length == 0 ? type.FullName : type.FullName.Substring(ns.Length + 1);
			lb.Write(ns);
			lb.Write(name);

			return true;
		}

		private void SaveCollection(ICollection coll, Type collType, Type itemType)
		{
			TypeCode itemTypeCode;

			/*
			 * Indexed collections can provide a method that takes the object and returns
			 * the indexes to use for it.
			 */

			IListPersist lp = coll as IListPersist;

			if (itemType != null)
				itemTypeCode = Type.GetTypeCode(itemType);
			else
				itemTypeCode = TypeCode.Object;

			lb.Write(coll.Count);

			foreach (object item in coll)
			{
				if (lp != null)
				{
					int[] indexes;
					object lpKey;

					// The collection maps each enumerated item to an index array and a key; the
					// indexes are written as an int array, giving count -1 when null.
					lp.EnumeratedItemToIndex(item, out indexes, out lpKey);

					SaveArrayItems(indexes, typeof(int));

					// A null index array means no key is written for that item.
					if (indexes == null)
						continue;

					SaveObject(lpKey, itemType, itemTypeCode);
				}
				else
					SaveObject(item, itemType, itemTypeCode);
			}
		}

		private void SaveArrayItems(System.Array array, Type itemType)
		{
			// Only the first dimension is counted, so the typed branches below handle
			// one-dimensional arrays. A null array writes only the null marker, a count of -1.
			int count = array != null ? array.GetLength(0) : -1;
			lb.Write(count);

			TypeCode typeCode;

			// With no item type, the loop at the end writes a type code before every element
			// instead of using a typed branch.
			if (itemType != null)
			{
				typeCode = Type.GetTypeCode(itemType);

				switch (typeCode)
				{
					case TypeCode.Boolean:
					{
						bool[] values = (bool[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.Char:
					{
						char[] values = (char[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.SByte:
					{
						sbyte[] values = (sbyte[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.Byte:
					{
						byte[] values = (byte[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.Int16:
					{
						short[] values = (short[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.UInt16:
					{
						ushort[] values = (ushort[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.Int32:
					{
						int[] values = (int[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.UInt32:
					{
						uint[] values = (uint[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.Int64:
					{
						long[] values = (long[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.UInt64:
					{
						ulong[] values = (ulong[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.Single:
					{
						float[] values = (float[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.Double:
					{
						double[] values = (double[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.Decimal:
					{
						decimal[] values = (decimal[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					case TypeCode.DateTime:
					{
						DateTime[] values = (DateTime[])array;
						for (int i=0; i<count; i++)
							Write(null, values[i]);

						break;
					}

					case TypeCode.String:
					{
						string[] values = (string[])array;
						for (int i=0; i<count; i++)
							lb.Write(values[i]);

						break;
					}

					// DBNull elements carry no data, so only the count is written.
					case TypeCode.DBNull:
						break;

					default:
					{
						// Other element types, including Object, go through the per-item writer
						// using the declared type.
						foreach (object o in array)
							SaveObject(o, itemType, typeCode);

						break;
					}
				}
			}
			else
			{
				foreach (object o in array)
					SaveObject(o, null, TypeCode.Object);
			}
		}

		private void SaveObject(object item, Type itemType, TypeCode itemTypeCode)
		{
			// When no type is declared, a TypeCode byte precedes the value; a null item writes
			// TypeCode.Empty.
			bool typeNotGiven = itemType == null;

			if (typeNotGiven)
			{
				if (item == null)
					itemTypeCode = TypeCode.Empty;
				else
				{
					itemType = item.GetType();
					itemTypeCode = Type.GetTypeCode(itemType);
				}

				lb.Write((byte)itemTypeCode);
			}

			// Object-coded items write a kind byte: 0 for enum, 1 for Color, 3 for array, 2
			// otherwise; enums and kind 2 also carry type information when the type was not
			// declared.
			if (itemTypeCode == TypeCode.Object)
			{
				if (itemType.IsEnum)
				{
					lb.Write((byte)0);
					if (typeNotGiven)
						SaveTypeInformation(itemType);
				}
				else if (item is Color)
					lb.Write((byte)1);
				else if (itemType.IsArray)
					lb.Write((byte)3);
				else
				{
					lb.Write((byte)2);
					if (typeNotGiven)
						SaveTypeInformation(itemType);
				}
			}

			// The value itself is handed on with the type and code chosen above, so the reader can
			// decode it the same way.
			SerializationExtenders.Write(this, "item", item, itemType, itemTypeCode);
		}
	}
}
