/*
 * Reads persisted values back from a text tree that derived classes navigate through the abstract
 * node members. Each typed Read overload fetches one element's string with GetElementValue and
 * parses it, leaving the target unchanged when the element is absent. Objects, collections and
 * arrays descend with OpenElement and return with CloseElement, which share the nodes stack of
 * ElementScope entries. When a type element names its assembly, ReadTypeAssembly pushes that
 * assembly onto classAssemblies and marks the top scope, and CloseElement pops it again. Start
 * must run before any read so that both stacks are reset and MainAssembly is the base for type
 * lookups.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Reflection;

namespace SysaVo.WinForms.Internal
{
	/// <summary>
	/// Base class for a text based serializer.
	/// This class derives from <see cref="SysaVo.WinForms.SerializerBase">SerializerBase</see> and implements
	/// the <see cref="SysaVo.WinForms.IPersistReader">IPersistReader</see> interface.
	/// </summary>
	[CLSCompliant(false)]
	public abstract class PersistTextRead : SerializerBase, IPersistReader
	{
		#region  Constructor

		/// <summary>
		///   Default constructor.
		/// </summary>
		protected PersistTextRead()
		{
			// KeepOldValues makes GetObject return any non-null existing reference instead of
			// creating a new instance.
			Style = PersistableStyle.HumanReadable | PersistableStyle.KeepOldValues;

			// The top entry is the assembly in which type names without an assembly attribute are
			// resolved.
			classAssemblies = new Stack<Assembly>();
			// Each successful OpenElement, and each item scope pushed by the collection and array
			// readers, is matched by one CloseElement pop.
			nodes = new Stack<PersistTextRead.ElementScope>();
		}

		#endregion

		#region	IPersistReader

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Culture"/>
		public CultureInfo Culture
		{
			get { return cultureInfo; }

			set { cultureInfo = value; }
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Start"/>
		public virtual bool Start(object mainObject, string signature)
		{
			// The base Start runs first; the stacks are then reset so a reader can be reused, and
			// MainAssembly becomes the bottom assembly entry.
			Start(mainObject);

			classAssemblies.Clear();
			classAssemblies.Push(MainAssembly);

			nodes.Clear();

			// The signature argument is not checked here, so this always reports success.
			return true;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Close"/>
		public virtual void Close()
		{
			object node = null;

			// Stack enumeration runs from the most recently opened scope down to the outermost, so
			// CloseValue sees inner levels first.
			foreach (PersistTextRead.ElementScope scope in nodes)
			{
				node = scope;

				if (node == null)
					continue;

				CloseValue(node);
			}
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Dispose"/>
		public void Dispose()
		{
			Close();
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Boolean)"/>
		public bool Read(string propertyName, ref bool value)
		{
			// A null string means the element is absent, and the caller's value is kept;
			// bool.TryParse accepts "true" or "false" in any letter case and ignores Culture.
			string str = GetElementValue(propertyName);

			if (str == null)
				return false;

			bool parsed;
			bool success = bool.TryParse(str, out parsed);

			if (success)
				value = parsed;

			return success;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Byte)"/>
		public bool Read(string propertyName, ref byte value)
		{
			string str = GetElementValue(propertyName);

			if (str == null)
				return false;

			byte parsed;
			// NumberStyles.Any with Culture accepts group separators, currency symbols,
			// parentheses and exponents; a value out of range, such as "300" for a byte, fails and
			// keeps the old value.
			bool success = byte.TryParse(str, NumberStyles.Any, Culture, out parsed);

			if (success)
				value = parsed;

			return success;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Int16)"/>
		public bool Read(string propertyName, ref short value)
		{
			string str = GetElementValue(propertyName);

			if (str == null)
				return false;

			short parsed;
			bool success = short.TryParse(str, NumberStyles.Any, Culture, out parsed);

			if (success)
				value = parsed;

			return success;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.UInt16)"/>
		public bool Read(string propertyName, ref ushort value)
		{
			string str = GetElementValue(propertyName);

			if (str == null)
				return false;

			ushort parsed;
			bool success = ushort.TryParse(str, NumberStyles.Any, Culture, out parsed);

			if (success)
				value = parsed;

			return success;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Int32)"/>
		public bool Read(string propertyName, ref int value)
		{
			string str = GetElementValue(propertyName);

			if (str == null)
				return false;

			int parsed;
			// Example with an en-US Culture: "1,234" parses to 1234, while "(5)" parses to -5.
			bool success = int.TryParse(str, NumberStyles.Any, Culture, out parsed);

			if (success)
				value = parsed;

			return success;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.UInt32)"/>
		public bool Read(string propertyName, ref uint value)
		{
			string str = GetElementValue(propertyName);

			if (str == null)
				return false;

			uint parsed;
			bool success = uint.TryParse(str, NumberStyles.Any, Culture, out parsed);

			if (success)
				value = parsed;

			return success;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Int64)"/>
		public bool Read(string propertyName, ref long value)
		{
			string str = GetElementValue(propertyName);

			if (str == null)
				return false;

			long parsed;
			bool success = long.TryParse(str, NumberStyles.Any, Culture, out parsed);

			if (success)
				value = parsed;

			return success;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.UInt64)"/>
		public bool Read(string propertyName, ref ulong value)
		{
			string str = GetElementValue(propertyName);

			if (str == null)
				return false;

			ulong parsed;
			bool success = ulong.TryParse(str, NumberStyles.Any, Culture, out parsed);

			if (success)
				value = parsed;

			return success;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Double)"/>
		public bool Read(string propertyName, ref double value)
		{
			string str = GetElementValue(propertyName);

			if (str == null)
				return false;

			double parsed;
			// With NumberStyles.Any an exponent is allowed, so "1.5e3" gives 1500 under a culture
			// whose decimal separator is a period.
			bool success = double.TryParse(str, NumberStyles.Any, Culture, out parsed);

			if (success)
				value = parsed;

			return success;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Single)"/>
		public bool Read(string propertyName, ref float value)
		{
			string str = GetElementValue(propertyName);

			if (str == null)
				return false;

			float parsed;
			bool success = float.TryParse(str, NumberStyles.Any, Culture, out parsed);

			if (success)
				value = parsed;

			return success;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.String)"/>
		public bool Read(string propertyName, ref string value)
		{
			// An empty string counts as a found value; only null means the element is missing.
			string v = GetElementValue(propertyName);

			if (v == null)
				return false;

			value = v;
			return true;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Globalization.CultureInfo)"/>
		public bool Read(string propertyName, ref CultureInfo value)
		{
			// The element text is used as a culture name, and an unknown name makes the
			// CultureInfo constructor throw.
			string cultureName = GetElementValue(propertyName);

			if (cultureName == null)
				return false;

			value = new CultureInfo(cultureName);

			if (value != null)
			{
#pragma warning disable 219

				string grpsep = null;
				int negnum = 0;
				string curSym = null;
				int negcurrcy = 0;

				// The four reads use the same element name, and each local keeps its initial null
				// or 0 when its read fails; the results are then written into the new culture's
				// NumberFormat.
				Read(propertyName, ref grpsep);
				Read(propertyName, ref negnum);
				Read(propertyName, ref curSym);
				Read(propertyName, ref negcurrcy);

				value.NumberFormat.NumberGroupSeparator = grpsep;
				value.NumberFormat.NumberNegativePattern = negnum;
				value.NumberFormat.CurrencySymbol = curSym;
				value.NumberFormat.CurrencyNegativePattern = negcurrcy;
#pragma warning restore 219
			}

			return true;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Type)"/>
		public bool Read(string propertyName, ref Type value)
		{
			// ReadTypeAssembly may push an assembly for this scope, and the CloseElement call
			// below pops it again together with the scope.
			OpenElement(propertyName);
			value = ReadTypeAssembly();
			CloseElement(propertyName);
			return true;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Drawing.Color)"/>
		public bool Read(string propertyName, ref Color value)
		{
			string val = this.GetElementValue(propertyName);
			if (val == null)
				return false;

			// The text is converted by the shared StringToColor helper of the base class.
			value = SerializerBase.StringToColor(val);
			return true;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Drawing.Font)"/>
		public bool Read(string propertyName, ref Font value)
		{
			// The font element must exist; without it the caller's font is kept and false is
			// returned.
			if (!OpenElement(propertyName))
				return false;

			bool test;
			string name;
			float size;
			bool bold;
			bool italic;
			bool underline;
			bool strikeout;
			FontStyle style = FontStyle.Regular;

			// The existing font supplies the starting values, or DefaultFontName at 8 points when
			// there is none.
			if (value == null)
			{
				bold = false;
				italic = false;
				underline = false;
				strikeout = false;
				name = DefaultFontName;
				size = 8f;
			}
			else
			{
				name = value.Name;
				bold = value.Bold;
				underline = value.Underline;
				strikeout = value.Strikeout;
				italic = value.Italic;
				size = value.Size;
			}

			// Each child element that is present overrides one property; for example, an existing
			// bold 10-point font with only Size 12 stored comes back as the same font, bold, at 12
			// points.
			string newName = null;
			if (Read("Name", ref newName))
				name = newName;

			float newSize = 0;
			if (Read("Size", ref newSize))
				size = newSize;

			test = false;
			if (Read("Bold", ref test))
				bold = test;

			if (Read("Italic", ref test))
				italic = test;

			if (Read("Underline", ref test))
				underline = test;

			if (Read("Strikeout", ref test))
				strikeout = test;

			if (bold)
				style |= FontStyle.Bold;

			if (italic)
				style |= FontStyle.Italic;

			if (underline)
				style |= FontStyle.Underline;

			if (strikeout)
				style |= FontStyle.Strikeout;

			// A new Font is always built, with the size taken as points and the style flags ORed
			// together.
			value = new Font(name, size, style, GraphicsUnit.Point);

			// OpenElement succeeded above, so this pops exactly the scope it pushed.
			CloseElement();
			return true;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.Drawing.Image)"/>
		public bool Read(string propertyName, ref Image value)
		{
			string fileName = null;

			if (Read(propertyName, ref fileName))
			{
				// The element holds a file path, and Image.FromFile throws if the file cannot be
				// found or decoded.
				value = Image.FromFile(fileName);
				return true;
			}

			return false;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.Read(string, ref System.DateTime)"/>
		public bool Read(string propertyName, ref DateTime value)
		{
			var str = GetElementValue(propertyName);

			if (str == null)
				return false;

			// RoundtripKind keeps the Kind given by a trailing "Z" or offset; unlike the other
			// overloads, a failed parse sets value to DateTime.MinValue through the out parameter.
			return DateTime.TryParse(str, Culture, DateTimeStyles.RoundtripKind, out value);
		}

		/// <summary>
		/// Returns the enum's underlying number widened to ulong, with wasRead set only when the
		/// element exists and Enum.Parse accepts it (a name in any case, comma-joined flags, or a
		/// number).
		/// </summary>
		public ulong ReadEnum(string propertyName, Type enumType, out bool wasRead)
		{
			wasRead = false;

			string number = GetElementValue(propertyName);

			ulong enumVal;

			if (number == null)
				return 0;

			try
			{
				// The int path sign-extends, so an int member with value -1 becomes
				// 18446744073709551615; a ulong base type keeps its full range through
				// Convert.ToUInt64.
				if (Enum.GetUnderlyingType(enumType) == typeof(int))
					enumVal = (ulong)(int)Enum.Parse(enumType, number, true);
				else if (Enum.GetUnderlyingType(enumType) == typeof(ulong))
					enumVal = Convert.ToUInt64(Enum.Parse(enumType, number, true));
				else
					enumVal = (ulong)Convert.ToInt64(Enum.Parse(enumType, number, true));

				wasRead = true;
				return enumVal;
			}
			catch (ArgumentException)
			{
				// An unknown name leaves wasRead false and yields 0.
				return 0;
			}
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.ReadObject(System.String, System.Object, System.Type, out System.Boolean)"/>

		public object ReadObject(string propertyName, object reference, Type type, out bool wasRead)
		{
			// A null name means the object is read from the current scope, as collection and array
			// items are; no element is opened and none is closed.
			if (propertyName != null)
			{
				if (!OpenElement(propertyName))
				{
					wasRead = false;
					return reference;
				}
			}

			wasRead = true;

			// ReadTypeAssembly marks nodes.Peek(), so a scope must already be on the stack;
			// callers that pass a null name push one first.
			if (type == null)
				type = ReadTypeAssembly();

			// This gives back the same reference, a new uninitialized instance, or null.
			reference = GetObject(reference, type);

			var persistable = reference as IPersistable;

			// Only IPersistable objects read their own members; any other object is returned as
			// GetObject produced it.
			if (persistable != null)
				persistable.Load(this);

			CloseElement(propertyName);
			return reference;
		}

		public ICollection ReadCollection(string propertyName, ICollection collection, Type collectionType, Type itemType, out bool wasRead)
		{
			// wasRead is set before the element lookup.
			wasRead = true;

			if (propertyName != null)
			{
				if (!OpenElement(propertyName))
					return collection;
			}

			if (collectionType == null)
				collectionType = ReadTypeAssembly();

			// A collection that does not implement IListPersist must implement IList, or the cast
			// in the branch below throws.
			collection = (ICollection)GetObject(collection, collectionType);

			if (collection != null)
			{
				var listPersist = collection as IListPersist;

				if (listPersist != null)
					ReadPCollection(listPersist, itemType);
				else
					ReadCollection((IList)(object)collection, itemType);
			}

			// A persistable collection also gets Load after its items, so it can read members of
			// its own.
			var persistable = collection as IPersistable;
			if (persistable != null)
				persistable.Load(this);

			CloseElement(propertyName);
			return collection;
		}

		/// <seealso cref="SysaVo.WinForms.IPersistReader.ReadArray(System.String, System.Array, System.Type, System.Type, out System.Boolean)"/>
		public Array ReadArray(string propertyName, Array array, Type arrayType, Type itemType, out bool wasRead)
		{
			wasRead = true;

			if (propertyName != null)
			{
				if (!OpenElement(propertyName))
					return array;
			}

			if (arrayType == null)
				arrayType = ReadTypeAssembly();

			// The private overload may return a larger new array, so the caller must use the
			// returned reference.
			array = ReadArray(array, arrayType, itemType);

			CloseElement(propertyName);
			return array;
		}

		/// <summary>
		/// Opens a new xml element and descends into the depth of the XSD document.
		/// <see cref="SysaVo.WinForms.Internal.PersistTextRead.CloseElement">CloseElement</see> must be called to 
		/// close the new xml element and to return to the original XSD position.
		/// </summary>
		/// <param name="name">
		///   The name of the new element.
		/// </param>
		/// <returns>
		///   <c>true</c>, if the new element could be opened. Otherwise <c>false</c>.
		/// </returns>
		public bool OpenElement(string name)
		{
			object newNode = null;

			// FindNode locates the named element and ExpandNode descends into it; either returning
			// null leaves the stack unchanged, so CloseElement may only follow a true result.
			newNode = FindNode(name);

			if (newNode == null)
				return false;

			object elderNode = null;

			elderNode = ExpandNode(newNode);

			if (elderNode == null)
				return false;

			nodes.Push(new ElementScope { Node = elderNode });

			return true;
		}

		/// <summary>
		/// Closes the last open element and returns to original element where the last 
		/// call of <see cref="SysaVo.WinForms.Internal.PersistTextRead.OpenElement">OpenElement</see> 
		/// happened.
		/// </summary>
		public void CloseElement()
		{
			// Pop throws InvalidOperationException on an empty stack, so CloseElement calls must
			// never outnumber the opens.
			ElementScope node = nodes.Pop();

			// An assembly pushed by ReadTypeAssembly while this scope was on top is dropped here,
			// so outer type names resolve in the enclosing assembly again.
			if (node != null && node.ownsAssembly)
				classAssemblies.Pop();

			if (node != null)
				CollapseNode(node.Node);
		}

		#endregion

		#region	Private Helper Methods

		/// <summary>
		/// A null name means the caller opened no element, so there is no scope to pop.
		/// </summary>
		void CloseElement(string name)
		{
			if (name != null)
				CloseElement();
		}

		/// <summary>
		/// Under KeepOldValues any non-null reference is kept even if its type differs from the
		/// requested one; otherwise it is kept only when its runtime type equals type exactly.
		/// </summary>
		object GetObject(object reference, Type type)
		{
			if (reference != null && ((Style & PersistableStyle.KeepOldValues) != 0))
				return reference;

			if (type == null && reference != null)
				type = reference.GetType();

			if (type == null)
				return null;

			// nothing has changed
			if (reference != null && reference.GetType() == type)
				return reference;

			return SerializerBase.GetUninitializedObject(type, CreateObjectDelegate, MainAssembly); // returns null on failure which is valid too
		}

		Type ReadTypeAssembly()
		{
			// Both attributes are needed to switch assembly; for example, type="A.B" with
			// assembly="Lib" pushes Lib, and a nested child with only type="A.C" is then looked up
			// in Lib.
			string typeName = GetAttributeValue("type");
			string assemblyName = GetAttributeValue("assembly");

			if (typeName != null && assemblyName != null)
			{
				Assembly assembly = ResolveAssembly(assemblyName, true);
				classAssemblies.Push(assembly);
				// Marking the current scope ties the pushed assembly to it, so CloseElement pops
				// the assembly when that scope ends.
				nodes.Peek().ownsAssembly = true;
			}

			return GetTypeFromAssembly(classAssemblies.Peek(), typeName);
		}

		void ReadCollection(IList collection, Type itemType)
		{
			object childNode = null;
			string childNodeName;
			object item = null;

			// The list is emptied first, so the stored items replace any existing ones.
			collection.Clear();

			foreach (object childNodeEnum in Childs)
			{
				childNodeName = GetNodeName(childNodeEnum);

				// Only children named "item" are read, compared without regard to case under
				// Culture; all other children are skipped.
				if (String.Compare(childNodeName, "item", true, Culture) == 0)
				{
					childNode = ExpandNode(childNodeEnum);
					// The child node is already known, so its scope is pushed directly instead of
					// through FindNode, and the CloseElement at the end of the block pops it.
					nodes.Push(new ElementScope { Node = childNode });
					item = null;

					// Built-in item types are converted from the element text with a
					// TypeConverter; other items go through ReadObject with a null name, which
					// reads from the scope just pushed.
					if (itemType != null && SerializerBase.IsBuiltInType(itemType))
					{
						object test;
						TypeConverter conv = TypeDescriptor.GetConverter(itemType);

						string val = GetElementValue(null);
						test = conv.ConvertFrom(null, Culture, val);

						item = test;
					}
					else // complex items
					{
						bool wasRead;

						if (itemType != null)
							item = SerializerBase.GetUninitializedObject(itemType, CreateObjectDelegate, MainAssembly);

						item = ReadObject(null, item, itemType, out wasRead);
					}

					// Null results are not added, so the list can end up shorter than the number
					// of item elements.
					if (item != null)
						collection.Add(item);

					CloseElement();
				}
			}
		}

		void ReadPCollection(IListPersist collection, Type itemType)
		{
			object item;

			string[] attrnames;
			// GetIndexes returns the number of index dimensions and the attribute names that hold
			// them; for example, {"row","col"} with row="2" col="5" gives indices [2,5].
			int indicesCount = collection.GetIndexes(out attrnames);

			// The array is reused for every item; all slots are overwritten before use, because an
			// item is only read when every index was found.
			int[] indices = new int[indicesCount];

			foreach (object childNodeEnum in Childs)
			{
				string childNodeName = GetNodeName(childNodeEnum);

				if (String.Compare(childNodeName, "item", true, Culture) == 0)
				{
					object node = ExpandNode(childNodeEnum);
					nodes.Push(new ElementScope { Node = node });

					int index = 0;
					string[] attributes = attrnames;
					string value;

					for (int attr = 0; attr < attributes.Length; attr++)
					{
						string attribute = attributes[attr];
						value = GetAttributeValue(attribute);

						// if no info is available go to next entry
						if (value == null)
							break;

						// A non-numeric attribute makes int.Parse throw FormatException, which is
						// not caught here.
						indices[index++] = int.Parse(value, Culture);
					}

					if (index == indicesCount)
					{
						// The collection is neither cleared nor extended; items are found by their
						// indices and loaded in place.
						item = collection.ItemFromIndex(indices);

						bool wasRead;
						// The returned object is discarded, so an item only changes through Load
						// on the instance that ItemFromIndex returned, when GetObject keeps it.
						ReadObject(null, item, itemType, out wasRead);
					}

					CloseElement();
				}
			}
		}

		/// <summary>
		/// Every child is read, whatever its name, and the items are stored only after the loop,
		/// since the required length is known only once all indices have been seen.
		/// </summary>
		Array ReadArray(Array array, Type arrayType, Type itemType)
		{
			List<object> items = new List<object>();
			List<int> indices = new List<int>();
			int maxIndex = -1;

			foreach (object childNodeNode in Childs)
			{
				int index;
				object node = ExpandNode(childNodeNode);
				nodes.Push(new ElementScope { Node = node });
				string attribute;
				object item;

				// A missing "index" attribute passes null to int.Parse, which throws
				// ArgumentNullException; that case and non-numeric text both map to index 0.
				try
				{
					attribute = GetAttributeValue("index");
					index = int.Parse(attribute, Culture);
				}
				catch (FormatException)
				{
					index = 0;
				}
				catch (ArgumentNullException)
				{
					index = 0;
				}

				if (index > maxIndex)
					maxIndex = index;

				indices.Add(index);
				item = null;

				if (itemType != null && SerializerBase.IsBuiltInType(itemType))
				{
					object test;
					TypeConverter conv = TypeDescriptor.GetConverter(itemType);

					string val = GetElementValue(null);
					test = conv.ConvertFrom(null, Culture, val);

					item = test;
				}
				else // complex items
				{
					bool wasRead;
					// For complex items the existing element at that index is passed as the
					// reference, so KeepOldValues can update it in place.
					if (array != null && index < array.Length)
						item = array.GetValue(index);

					item = ReadObject(null, item, itemType, out wasRead);
				}

				items.Add(item);
				CloseElement();
			}

			// The array only grows: with index 0 and 3 and an existing length of 2, maxIndex is 3,
			// a length-4 array receives the two old elements, and slots 0 and 3 are then set.
			if (array == null || maxIndex >= array.Length)
			{
				// The element type comes from arrayType, so it must be an array type.
				Array newArray = Array.CreateInstance(arrayType.GetElementType(), maxIndex + 1);

				if (array != null)
					array.CopyTo(newArray, 0);

				array = newArray;
			}

			for (int i = 0; i < indices.Count; i++)
			{
				// Slots not named by any child keep their values, and a later child with the same
				// index overwrites an earlier one.
				array.SetValue(items[i], indices[i]);
			}

			return array;
		}

		#endregion

		#region	Private Fields

		Stack<Assembly> classAssemblies;
		Stack<ElementScope> nodes;

		/// <summary>
		/// When this is null, the numeric TryParse calls fall back to the current culture.
		/// </summary>
		CultureInfo cultureInfo;

		#endregion

		#region	Protected Abstract Methods

		/// <summary>
		/// Returns a string value for a given element name.
		/// </summary>
		/// <param name="name">
		///   The element name to serach for.
		/// </param>
		/// <returns>
		///   The elements value string or <c>null</c> if nothing was found.
		/// </returns>
		protected abstract string GetElementValue(string name);

		/// <summary>
		/// Opens a node to new depth/level.
		/// </summary>
		/// <param name="node">The actual node.</param>
		/// <returns></returns>
		protected abstract object ExpandNode(object node);

		/// <summary>
		/// Collapses to a old depth/level.
		/// </summary>
		/// <param name="parent"></param>
		protected abstract void CollapseNode(object parent);

		/// <summary>
		/// Returns the opening part of the current element like 
		/// e.g. &lt;element&gt
		/// </summary>
		/// <param name="node">The actual node.</param>
		/// <returns></returns>
		protected abstract string GetNodeName(object node);

		/// <summary>
		/// Locates one element of a path <paramref name="treeName">treeName</paramref>.
		/// </summary>
		/// <param name="name">the element name.</param>
		/// <returns></returns>
		protected abstract object FindNode(string name);

		/// <summary>
		/// Some readers supports closing nodes in order of their level/depth.
		/// </summary>
		/// <param name="oldValue"></param>
		protected abstract void CloseValue(object oldValue);

		/// <summary>
		/// Gets the value of a specified attribute name <paramref name="name">name</paramref>.
		/// </summary>
		/// <param name="name">the attribute name.</param>
		/// <returns></returns>
		protected abstract string GetAttributeValue(string name);

		/// <summary>
		/// Returns all elements within the actual element.
		/// </summary>
		protected abstract IEnumerable Childs { get; }

		#endregion

		/// <summary>
		/// One open level: Node is passed to CollapseNode on close, and ownsAssembly records that
		/// ReadTypeAssembly pushed an assembly while this scope was on top.
		/// </summary>
		private sealed class ElementScope
		{
			public object Node;
			public bool ownsAssembly;
		}
	}
}
