/*
 * Tracks up to 64 properties as bits in three ulong words: setFlags for properties that hold a
 * value, dirtyFlags for properties changed since the last reset, and persistFlags for properties
 * that a loaded stream carried. Set and Reset update the bits and raise PropertyChanging, while
 * Save, Load and the ShouldSerialize overloads use the bits to decide what an IPersistWriter or
 * IPersistReader streams. For a tree of containers, the flags go to a binary stream as 8-byte
 * headers (level, index, data size) followed by optional data. RestorePropertyManagers then walks
 * the tree in the same order, and SynchronizeReader locates each record. SaveContainer takes that
 * snapshot, serializes the object, and then restores the flags from the snapshot.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;

namespace SysaVo.WinForms.Internal
{
	/// <summary>
	/// An optimzed data structure designed to tracked properties with the concepts of whether the
	/// properties are set or need to be serialized (dirty).
	/// </summary>
	[CLSCompliant(false)]
	public struct PropertyManager
	{
		/// <summary>
		/// Bit i is 1 when property i holds an explicit value; Get returns the member value only
		/// for set bits.
		/// </summary>
		private ulong setFlags;
		/// <summary>
		/// Bit i is 1 when property i changed since the last ResetDirty; the persistable bits are
		/// kept 1 by ResetDirty, which is why IsAnyDirty compares against them rather than zero.
		/// </summary>
		private ulong dirtyFlags;
		/// <summary>
		/// Set by Load from the stream; ShouldSerialize(reader) tests it to tell which properties
		/// the stream actually contains.
		/// </summary>
		private ulong persistFlags;
		/// <summary>
		/// Bits for the indices given as untracedProperties; they are ORed into every flag word at
		/// construction and after Load, so those properties always count as set, dirty and
		/// persisted.
		/// </summary>
		private readonly ulong persistableFlags;
		private readonly string[] propertyNames;
		private EventHandler<PropertyManagerChangeEventArgs> propertyChangingEvent;

		/// <summary>
		/// Indices must be 0–63; C# masks a ulong shift count to six bits, so index 64 would land
		/// on bit 0. Example: untracedProperties {3} gives persistableFlags 8, and all three flag
		/// words start at 8, so IsAnySet is true right after construction.
		/// </summary>
		public PropertyManager(string[] propertyNames, params int[] untracedProperties)
		{
			this.propertyNames = propertyNames;
			persistableFlags = 0;

			foreach (int prop in untracedProperties)
			{
				persistableFlags |= (ulong) 1 << prop;
			}

			dirtyFlags = setFlags = persistFlags = persistableFlags;
			propertyChangingEvent = null;
		}

		[CLSCompliant(false)]
		public void Save(IPersistWriter writer)
		{
			// Human-readable streams write no flag record at all; Load mirrors this by treating
			// every property as persisted.
			if ((writer.Style & PersistableStyle.HumanReadable) != 0)
			{
				return;
			}

			// The leading byte is the record marker that Load reads back before the flags.
			writer.Write(null, (byte) 1);

			// Writes the set mask or the dirty mask, matching which properties
			// ShouldSerialize(writer) lets through for this serialization type.
			if (writer.SerializationType == SerializationType.SerializeSetProperties)
			{
				writer.Write(null, setFlags);
				return;
			}

			writer.Write(null, dirtyFlags);
		}

		[CLSCompliant(false)]
		public void Load(IPersistReader reader)
		{
			if ((reader.Style & PersistableStyle.HumanReadable) != 0)
			{
				persistFlags = ulong.MaxValue;
				return;
			}

			// If Read reports no marker, persistFlags keeps its previous value, which is
			// persistableFlags after construction.
			byte flag = 1;
			if (reader.Read(null, ref flag))
			{
				reader.Read(null, ref persistFlags);
				// Re-adds the untraced bits, because the saved mask may not contain them.
				persistFlags |= persistableFlags;
			}

			// Compatibility mode overrides whatever was read and treats every property as present.
			if (reader.SerializationType == SerializationType.CompatibilityMode)
			{
				persistFlags = ulong.MaxValue;
			}
		}

		/// <summary>
		/// The delegate is invoked only when the property is unset, so an expensive default is
		/// computed lazily.
		/// </summary>
		public T Get<T>(T memberValue, int index, GetValueDelegate<T> defaultValue)
		{
			return IsSet(index) ? memberValue : defaultValue();
		}

		public T Get<T>(T memberValue, int index, T defaultValue)
		{
			return IsSet(index) ? memberValue : defaultValue;
		}

		/// <summary>
		/// Marks the property set and dirty before notifying, so a handler that queries IsSet
		/// already sees the new state. The sender is a boxed copy of this struct.
		/// </summary>
		public T Set<T>(T value, int index)
		{
			Set(index);
			if (propertyChangingEvent != null)
			{
				propertyChangingEvent(this, new PropertyManagerChangeEventArgs<T>(index, propertyNames[index], value));
			}
			return value;
		}

		/// <summary>
		/// Clears the set bit but marks the property dirty, because returning to the default is
		/// itself a change to persist.
		/// </summary>
		public T Reset<T>(int index, T value)
		{
			Reset(index);
			if (propertyChangingEvent != null)
			{
				propertyChangingEvent(this, new PropertyManagerChangeEventArgs<T>(index, propertyNames[index], value));
			}
			return value;
		}

		public void Set(int index)
		{
			var mask = (ulong) 1 << index;
			setFlags |= mask;
			dirtyFlags |= mask;
		}

		public void Reset(int index)
		{
			var mask = (ulong) 1 << index;
			setFlags &= ~mask;
			dirtyFlags |= mask;
		}

		public void ResetDirty()
		{
			dirtyFlags = persistableFlags;
		}

		/// <summary>
		/// Replaces the dirty mask with the set mask, so a dirty-properties save then writes
		/// exactly the properties that hold values.
		/// </summary>
		public void MakeSetDirty()
		{
			dirtyFlags = setFlags;
		}

		public bool IsSet(int index)
		{
			return (setFlags & ((ulong) 1 << index)) != 0;
		}

		public bool IsDirty(int index)
		{
			return (dirtyFlags & ((ulong) 1 << index)) != 0;
		}

		public bool IsAnySet
		{
			get { return setFlags != 0; }
		}

		public bool IsAnyDirty
		{
			get { return dirtyFlags != persistableFlags; }
		}

		/// <summary>
		/// The child writes its own records starting at (level, index). Its aggregate status is
		/// then folded into this manager's bit propertyIndex. Bits are only ORed here and never
		/// cleared, so a nested change makes the owning property count as set or dirty.
		/// </summary>
		public void ResolveChildProperties(
			BinaryWriter savedPropertyManagers, IPropertyManagerContainer child,
			int propertyIndex, int level, int index,
			bool reverseOperations)
		{
			bool anySet;
			bool anyDirty;

			child.ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out anySet, out anyDirty);

			ulong mask = (ulong) 1 << propertyIndex;

			if (anyDirty)
			{
				dirtyFlags |= mask;
			}

			if (anySet)
			{
				setFlags |= mask;
			}
		}

		public void RestoreFromState(BinaryReader savedPropertyManagers, int level, int index)
		{
			if (SynchronizeReader(savedPropertyManagers, level, index))
			{
				LoadState(savedPropertyManagers);
			}
		}

		/// <summary>
		/// Position the reader stream for this level and index.
		/// </summary>
		/// <param name="savedPropertyManagers"></param>
		/// <param name="level"></param>
		/// <param name="index"></param>
		/// <remarks>
		/// This function assumes that the entire container structure is saved with data for every container in the structure.
		/// </remarks>
		/// <returns>true if the reader stream is available for the PropertyManager at the given location. false if the
		/// reader doesn't have the data.</returns>
		public static bool SynchronizeReader(BinaryReader savedPropertyManagers, int level, int index)
		{
			int thisLevel, thisIndex;

			// Records are scanned forward from the current position. Deeper-level records and
			// same-level records with a lower index are skipped. Example: when seeking (1,2), the
			// records (2,0) and (1,0) are skipped and (1,2) matches. A record at (0,5) stops the
			// scan and returns false.
			while (savedPropertyManagers.BaseStream.Position != savedPropertyManagers.BaseStream.Length)
			{
				int size = LoadStateHeader(savedPropertyManagers, out thisLevel, out thisIndex);

				if (thisLevel > level || (thisLevel == level && thisIndex < index))
				{
					// skip to next
					savedPropertyManagers.BaseStream.Seek(size, SeekOrigin.Current);
					continue;
				}

				// move back to the start of the header
				savedPropertyManagers.BaseStream.Seek(-8, SeekOrigin.Current);
				return thisLevel == level && thisIndex == index;
			}

			return false;
		}

		public static void SaveStateHeader(BinaryWriter savedPropertyManagers, int level, int index, int dataSize)
		{
			// Level and index are stored as ushort, so values outside that range would be
			// truncated in release builds, where the asserts do not run.
			Debug.Assert(level >= 0 && level < ushort.MaxValue);
			Debug.Assert(index >= 0 && index <= ushort.MaxValue);
			savedPropertyManagers.Write((ushort) level);
			savedPropertyManagers.Write((ushort) index);
			savedPropertyManagers.Write(dataSize);
		}

		public void SaveState(BinaryWriter savedPropertyManagers, int level, int index)
		{
			// The data size of 16 covers the two ulong words that follow. CombineStates recognizes
			// a manager record by this size.
			SaveStateHeader(savedPropertyManagers, level, index, 2*sizeof (ulong));
			// data
			savedPropertyManagers.Write(setFlags);
			savedPropertyManagers.Write(dirtyFlags);
		}

		public static int LoadStateHeader(BinaryReader savedPropertyManagers, out int level, out int index)
		{
			level = savedPropertyManagers.ReadUInt16();
			index = savedPropertyManagers.ReadUInt16();
			int dataSize = savedPropertyManagers.ReadInt32();
			return dataSize;
		}

		public void LoadState(BinaryReader savedPropertyManagers)
		{
			int level, index;
			// Expects the reader to be positioned at this record's header, as SynchronizeReader
			// leaves it. The header values are discarded.
			LoadStateHeader(savedPropertyManagers, out level, out index);
			// data
			setFlags = savedPropertyManagers.ReadUInt64();
			dirtyFlags = savedPropertyManagers.ReadUInt64();
		}

		public static void CombineStates(
			BinaryWriter combinedState,
			BinaryReader newState, BinaryReader savedState, int dataSize)
		{
			// A size of 0 is what a CollectionContainer header carries, so there are no flags to
			// merge.
			if (dataSize == 0)
			{
				// no new state and saved state not found so no property manager data was saved
				return;
			}

			if (dataSize != 2*sizeof (ulong))
			{
				// no new state found so no property manager data was saved for this container
				return;
			}

			// Both readers must be positioned at the data of matching records.
			ulong newSetFlags = newState.ReadUInt64();
			ulong newDirtyFlags = newState.ReadUInt64();
			savedState.ReadUInt64(); // skip save setFlags since they aren't used.
			ulong oldDirtyFlags = savedState.ReadUInt64();

			// the combined flags indicate any change since the last time state was saved
			ulong combinedDirtyFlags = newDirtyFlags | oldDirtyFlags;

			// the combined set flags should always be the set flags for the new state
			ulong combinedSetFlags = newSetFlags;

			combinedState.Write(combinedSetFlags);
			combinedState.Write(combinedDirtyFlags);
		}

		public event EventHandler<PropertyManagerChangeEventArgs> PropertyChanging
		{
			add
			{
				EventHandler<PropertyManagerChangeEventArgs> oldHandler;
				EventHandler<PropertyManagerChangeEventArgs> useHandler = propertyChangingEvent;

				// Lock-free subscription: each pass builds a new combined delegate and publishes
				// it only if the field still holds the delegate the pass started from. Otherwise
				// it retries with the value another thread stored.
				do
				{
					oldHandler = useHandler;
					useHandler = Interlocked.CompareExchange(ref propertyChangingEvent,
					                                         (EventHandler<PropertyManagerChangeEventArgs>)
					                                         Delegate.Combine(oldHandler, value),
					                                         oldHandler);
				} while (oldHandler != useHandler);
			}

			remove
			{
				EventHandler<PropertyManagerChangeEventArgs> oldHandler;
				EventHandler<PropertyManagerChangeEventArgs> useHandler = propertyChangingEvent;

				do
				{
					oldHandler = useHandler;
					useHandler = Interlocked.CompareExchange(ref propertyChangingEvent,
					                                         (EventHandler<PropertyManagerChangeEventArgs>)
					                                         Delegate.Remove(oldHandler, value),
					                                         oldHandler);
				} while (oldHandler != useHandler);
			}
		}

		/// <summary>
		/// In human-readable mode, every property is read. Otherwise only bits recorded in
		/// persistFlags are read.
		/// </summary>
		public bool ShouldSerialize(IPersistReader reader, int index)
		{
			return
				(reader.Style & PersistableStyle.HumanReadable) != 0 ? true : (persistFlags & ((ulong) 1 << index)) != 0;
		}

		public bool ShouldSerialize(IPersistWriter writer, int index)
		{
			// Unrecognized serialization types write every property.
			switch (writer.SerializationType)
			{
				case SerializationType.SerializeSetProperties:
					return IsSet(index);
				case SerializationType.SerializeDirtyProperties:
					return IsDirty(index);
				default:
					return true;
			}
		}

		// The following code resolves the save and restore of  the setFlags and dirtyFlags through a
		// container object so that the state is separated from the data being managed.

		#region State save and restore management methods

		public static MemoryStream SaveContainer(
			IPropertyManagerContainer container, IPersistWriter writer, bool reverseOperations)
		{
			// The MemoryStream holds the flag snapshot taken before the object is written.
			var savedPropertyManagers = new MemoryStream();
			bool anySet, anyDirty;
			container.ResolveNestedProperties(new BinaryWriter(savedPropertyManagers), 0, 0, reverseOperations,
			                                  out anySet, out anyDirty);
			writer.WriteObject("Container", container, container.GetType());
			savedPropertyManagers.Position = 0;
			// Rewinds and replays the snapshot, so the flags after the call match those before
			// WriteObject. The stream is returned still holding the snapshot.
			container.RestorePropertyManagers(new BinaryReader(savedPropertyManagers), 0, 0, reverseOperations);
			return savedPropertyManagers;
			// Caller needs to call Dispose() on the MemoryStream.
		}

		#endregion State save and restore management methods

		#region Nested types

		/// <summary>
		/// Lazily supplies a default value to Get when the property is unset.
		/// </summary>
		public delegate T GetValueDelegate<T>();

		#region Object State Management

		/// <summary>
		/// Adapts a plain sequence into the container tree. It writes a header with data size 0 for
		/// itself and places each item that is a container at level + 1.
		/// </summary>
		public class CollectionContainer<T> : IPropertyManagerContainer
		{
			private readonly IEnumerable<T> collection;

			public CollectionContainer(IEnumerable<T> collection)
			{
				this.collection = collection;
			}

			public void ResolveNestedProperties(
				BinaryWriter savedPropertyManagers, int level, int index,
				bool reverseOperations,
				out bool isAnyPropertySet, out bool isAnyPropertyDirty
				)
			{
				// The header is written even for a null collection, so the restore path always
				// finds a record for this position.
				PropertyManager.SaveStateHeader(savedPropertyManagers, level, index, 0);
				isAnyPropertyDirty = isAnyPropertySet = false;
				if (collection == null)
				{
					return;
				}
				int count = 0;
				foreach (var value in collection)
				{
					var container = value as IPropertyManagerContainer;
					if (container != null)
					{
						bool valueAnySet, valueAnyDirty;
						// count advances only for container items, so child indices are dense
						// among containers. The restore loop must enumerate the collection in the
						// same order.
						container.ResolveNestedProperties(savedPropertyManagers, level + 1, count++, reverseOperations, out valueAnySet,
						                                  out valueAnyDirty);
						isAnyPropertySet |= valueAnySet;
						isAnyPropertyDirty |= valueAnyDirty;
					}
				}
			}

			public void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
			{
				if (!PropertyManager.SynchronizeReader(savedPropertyManagers, level, index))
				{
					return;
				}
				// Consumes this collection's header. The out values equal the incoming level and
				// index, since SynchronizeReader matched them.
				PropertyManager.LoadStateHeader(savedPropertyManagers, out level, out index);
				if (collection == null)
				{
					return;
				}
				int count = 0;
				foreach (var value in collection)
				{
					// Like the save path, items that are not containers are skipped and take no index.
					var container = value as IPropertyManagerContainer;
					if (container != null)
					{
						container.RestorePropertyManagers(savedPropertyManagers, level + 1, count++, reverseOperations);
					}
				}
			}

			public void ResetDirty()
			{
				if (collection == null)
				{
					return;
				}
				// The sequence object itself may also be a container; it is reset in addition to
				// its items.
				var collectionContainer = collection as IPropertyManagerContainer;
				if (collectionContainer != null)
				{
					collectionContainer.ResetDirty();
				}
				foreach (var value in collection)
				{
					var container = value as IPropertyManagerContainer;
					if (container != null)
					{
						container.ResetDirty();
					}
				}
			}

			public void MakeSetDirty()
			{
				if (collection == null)
				{
					return;
				}
				var collectionContainer = collection as IPropertyManagerContainer;
				if (collectionContainer != null)
				{
					collectionContainer.MakeSetDirty();
				}
				foreach (var value in collection)
				{
					var container = value as IPropertyManagerContainer;
					if (container != null)
					{
						container.MakeSetDirty();
					}
				}
			}
		}

		/// <summary>
		/// Fixed-size list of child containers owned by one PropertyManager. Each entry pairs the
		/// property index whose bits reflect the child with the child itself.
		/// </summary>
		public class ContainerCollection
		{
			private readonly KeyValuePair<int, IPropertyManagerContainer>[] containers;
			private int index;

			public ContainerCollection(int count)
			{
				containers = new KeyValuePair<int, IPropertyManagerContainer>[count];
				index = 0;
			}

			public void Add(IPropertyManagerContainer container, int propertyIndex)
			{
				// Filled in order. Adding more than count entries throws IndexOutOfRangeException,
				// and slots never filled keep a null container.
				containers[index++] = new KeyValuePair<int, IPropertyManagerContainer>(propertyIndex, container);
			}

			public void ResolveNestedProperties(
				ref PropertyManager propertyManager,
				BinaryWriter savedPropertyManagers, int level, int index,
				bool reverseOperations,
				ref bool isAnyPropertySet, ref bool isAnyPropertyDirty)
			{
				foreach (KeyValuePair<int, IPropertyManagerContainer> container in containers)
				{
					// A null child still consumes an index, so positions stay the same between
					// save and restore even when children are missing.
					if (container.Value == null)
					{
						index++;
						continue;
					}
					// Children are written at the same level as the owner, with consecutive
					// indices starting from the given index.
					propertyManager.ResolveChildProperties(savedPropertyManagers, container.Value, container.Key, level, index,
					                                       reverseOperations);
					index++;
				}
				// Read after the loop, so bits raised by ResolveChildProperties are included in
				// the reported status.
				isAnyPropertySet |= propertyManager.IsAnySet;
				isAnyPropertyDirty |= propertyManager.IsAnyDirty;
			}

			public void RestorePropertyManagers(
				ref PropertyManager propertyManager,
				BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
			{
				// Must visit slots in the same order and with the same index arithmetic as
				// ResolveNestedProperties, or SynchronizeReader will not find the matching
				// records.
				foreach (KeyValuePair<int, IPropertyManagerContainer> container in containers)
				{
					if (container.Value == null)
					{
						index++;
						continue;
					}
					container.Value.RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
					index++;
				}
			}


			public void ResetDirty(ref PropertyManager propertyManager)
			{
				// Resets the owner first, then each child, so the whole subtree ends with no dirty
				// bits beyond the untraced ones.
				propertyManager.ResetDirty();
				foreach (KeyValuePair<int, IPropertyManagerContainer> container in containers)
				{
					if (container.Value == null)
					{
						continue;
					}
					container.Value.ResetDirty();
				}
			}

			public void MakeSetDirty(ref PropertyManager propertyManager)
			{
				propertyManager.MakeSetDirty();
				foreach (KeyValuePair<int, IPropertyManagerContainer> container in containers)
				{
					if (container.Value == null)
					{
						continue;
					}
					container.Value.MakeSetDirty();
				}
			}
		}

		#endregion Object State Management
	}

	#endregion Nested types
}
