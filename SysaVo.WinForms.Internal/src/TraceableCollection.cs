/*
 * A Collection<T> that can log each insert, set, remove, clear and swap as a small index-only
 * record, so later calls can replay, reverse, serialize or discard that log. Logging starts only
 * after ResetDirty creates an empty log. It stops when ClearOperations or AdjustToOperations drops
 * the log. ResolveNestedProperties writes the log reversed into a binary block and recurses into
 * items that are themselves containers. RestorePropertyManagers reads such a block back and
 * recurses the same way. IPersistable Save and Load move the same log through the named-value
 * persistence writer and reader.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.IO;
using SysaVo;

#pragma warning disable CA1001, CA1710

namespace SysaVo.WinForms.Internal
{
    /// <summary>
    /// This is collection class used into <see cref="PropertyManager"/> for resolvable lists.
    /// </summary>
    /// <typeparam name="T">The generic parameter T.</typeparam>
    public class TraceableCollection<T> : Collection<T>, IPropertyManagerContainer, ITraceableCollection, IPersistable
    {
        #region TraceableCollection<T>.Operation class

        /// <summary>
        /// Values follow declaration order starting at zero and are stored as a byte in the binary
        /// block and through WriteEnum, so reordering or inserting members changes how saved data
        /// is read.
        /// </summary>
        enum OperationKind
        {
            Insert,
            Set,
            Remove,
            Clear,
            Swap2
        }

        /// <summary>
        /// One logged change, made of a kind and up to two positions; no item values are kept, so
        /// replaying a record only reproduces the shape of a change.
        /// </summary>
        sealed class Operation : IPersistable
        {
            OperationKind _code;
            int _index;
            int _index2;

            public OperationKind Code
            {
                get { return _code; }
                set { _code = value; }
            }

            public int Index
            {
                get { return _index; }
                set { _index = value; }
            }

            public int Index2
            {
                get { return _index2; }
                set { _index2 = value; }
            }

            void IPersistable.Save(IPersistWriter writer)
            {
                this.Save(writer);
            }

            void Save(IPersistWriter writer)
            {
                PersistableStyle style = writer.Style;

                writer.WriteEnum("Code", (ulong)this.Code, typeof(OperationKind));
                writer.Write("Index", this.Index);
                writer.Write("Index2", this.Index2);
            }

            void IPersistable.Load(IPersistReader reader)
            {
                this.Load(reader);
            }

            void Load(IPersistReader reader)
            {
                bool modified;

                // The flag test is true when KeepOldValues is absent; in that case any field the
                // reader does not report as present is reset to its default (Insert, 0, 0),
                // otherwise the current value is left as it was.
                bool keepOldValue = (reader.Style & PersistableStyle.KeepOldValues) == 0;

                OperationKind code =
                    (OperationKind)reader.ReadEnum("Code", typeof(OperationKind), out modified);
                if (modified)
                {
                    this.Code = code;
                }
                else if (keepOldValue)
                {
                    this.Code = OperationKind.Insert;
                }

                int index;
                index = 0;
                modified = reader.Read("Index", ref index);
                if (modified)
                {
                    this.Index = index;
                }
                else if (keepOldValue)
                {
                    this.Index = 0;
                }

                index = 0;
                modified = reader.Read("Index2", ref index);
                if (modified)
                {
                    this.Index2 = index;
                }
                else if (keepOldValue)
                {
                    this.Index2 = 0;
                }
            }

        }

        #endregion

        /// <summary>
        /// While true, the overridden mutators and Swap change the list without logging, so Adjust
        /// can rewrite this collection without adding to the log it is enumerating.
        /// </summary>
        bool _readOnly;
        /// <summary>
        /// Set once a reversed log has been written by ResolveNestedProperties; the log is then
        /// already reversed in place, and this flag stops a second pass from reversing it back.
        /// </summary>
        bool _isAnyPropertyDirty;
        /// <summary>
        /// Null means logging is off; an empty list means logging is on with nothing recorded yet.
        /// </summary>
        List<Operation> _operations;

        /// <summary>
        /// Initializes a new instance of the <see cref="TraceableCollection&lt;T&gt;"/> class.
        /// </summary>
        public TraceableCollection()
        {
        }

        /// <summary>
        /// The record is added only after the base insert succeeds, so an out-of-range index throws
        /// before anything is logged.
        /// </summary>
        protected override void InsertItem(int index, T item)
        {
            base.InsertItem(index, item);
            if (!_readOnly)
            {
                if (_operations != null)
                {
                    _operations.Add(new Operation
                        { Code=OperationKind.Insert, Index=index });
                }
            }
        }

        protected override void SetItem(int index, T item)
        {
            base.SetItem(index, item);
            if (!_readOnly)
            {
                if (_operations != null)
                {
                    _operations.Add(new Operation
                        { Code=OperationKind.Set, Index=index });
                }
            }
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            if (!_readOnly)
            {
                if (_operations != null)
                {
                    _operations.Add(new Operation
                        { Code=OperationKind.Remove, Index=index });
                }
            }
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            if (!_readOnly)
            {
                if (_operations != null)
                {
                    // A clear carries no position; its Index and Index2 stay 0.
                    _operations.Add(new Operation
                        { Code=OperationKind.Clear });
                }
            }
        }

        /// <summary>
        /// Applies all recorded operations to the collection as permanent list changes
        /// and clears the recorded operations.
        /// Method does nothing if no operations are recorded.
        /// </summary>
        public void AdjustToOperations()
        {
            // Without a log there is nothing to replay, and the flags are left untouched.
            if (_operations == null)
            {
                return;
            }
            // Adjust calls Insert, RemoveAt and the indexer on this collection; with logging on,
            // each call would append to _operations during its own foreach and the enumeration
            // would throw.
            _readOnly = true;
            Adjust(this);
            _readOnly = false;
            // Dropping the log also turns logging off until ResetDirty is called again.
            _operations = null;
            _isAnyPropertyDirty = false;
        }

        /// <summary>
        /// Clears the collection from all operations.
        /// </summary>
        public void ClearOperations()
        {
            // Turns logging off as well as discarding the records, because the mutators log only
            // into a non-null list.
            _operations = null;
            _isAnyPropertyDirty = false;
        }

        /// <summary>
        /// Swaps the values of the collection items.
        /// Method call can be persistently recorded.
        /// </summary>
        /// <param name="index">The index.</param>
        /// <param name="index2">The index2.</param>
        public void Swap(int index, int index2)
        {
            // The base SetItem is called directly, so the two element writes are not logged as two
            // Set records, and any SetItem override in a derived class is not run.
            T temp = this[index];
            base.SetItem(index, this[index2]);
            base.SetItem(index2, temp);

            if (!_readOnly)
            {
                if (_operations != null)
                {
                    // One Swap2 record holds both positions; ReverseOperation undoes it by
                    // exchanging the two positions.
                    _operations.Add(new Operation
                        { Code=OperationKind.Swap2, Index=index, Index2=index2 });
                }
            }
        }

        #region Adjusting

        /// <summary>
        /// Replays the log in order against target, using default(T) for inserted or set slots.
        /// Records whose positions fall outside the target's current size are skipped instead of
        /// throwing. For example, Remove at 5 on a three-item list does nothing.
        /// </summary>
        private void Adjust(IList<T> target)
        {
            foreach (Operation operation in _operations)
            {
                switch (operation.Code)
                {
                    case OperationKind.Insert:
                        // Count itself is a valid insert position because it appends; Set, Remove
                        // and Swap2 need positions strictly below Count.
                        if (operation.Index <= target.Count)
                        {
                            target.Insert(operation.Index, default(T));
                        }
                        break;

                    case OperationKind.Set:
                        if (operation.Index < target.Count)
                        {
                            target[operation.Index] = default(T);
                        }
                        break;

                    case OperationKind.Remove:
                        if (operation.Index < target.Count)
                        {
                            target.RemoveAt(operation.Index);
                        }
                        break;

                    case OperationKind.Clear:
                        target.Clear();
                        break;

                    case OperationKind.Swap2:
                        if (operation.Index < target.Count && operation.Index2 < target.Count)
                        {
                            T temp = target[operation.Index];
                            target[operation.Index] = target[operation.Index2];
                            target[operation.Index2] = temp;
                        }
                        break;
                }
            }
        }

        #endregion

        #region IPropertyManagerContainer Implementation

        /// <summary>
        /// Starting a fresh empty list turns logging on. Each item that is itself a container is
        /// reset the same way, so a whole tree starts tracking together.
        /// </summary>
        protected virtual void ResetDirty()
        {
            _operations = new List<Operation>();
            _isAnyPropertyDirty = false;

            foreach (object item in Items)
            {
                IPropertyManagerContainer ipmc = item as IPropertyManagerContainer;
                if (ipmc != null)
                {
                    //apply for nested objects
                    ipmc.ResetDirty();
                }
            }
        }

        void IPropertyManagerContainer.ResetDirty()
        {
            this.ResetDirty();
        }

        /// <summary>
        /// The collection keeps no set state of its own, so this only passes the call to items that
        /// are containers.
        /// </summary>
        protected virtual void MakeSetDirty()
        {
            foreach (object item in Items)
            {
                //apply for nested objects
                IPropertyManagerContainer ipmc = item as IPropertyManagerContainer;
                if (ipmc != null)
                {
                    ipmc.MakeSetDirty();
                }
            }
        }

        void IPropertyManagerContainer.MakeSetDirty()
        {
            this.MakeSetDirty();
        }

        /// <summary>
        /// Writes a state header for this collection at the given level and index, then one block
        /// per container item at level + 1. Both out flags are combined with those of nested items
        /// using OR.
        /// </summary>
        protected virtual void ResolveNestedProperties(
            BinaryWriter savedPropertyManagers, int level, int index,
            bool reverseOperations,
            out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            IEnumerable<T> saveTarget = Items;

            // The reversed log is written only on the first pass after logging began; on later
            // passes, or when reversing is not requested, a header with block size 0 is written.
            if (!_isAnyPropertyDirty && reverseOperations
                && _operations != null && _operations.Count > 0)
            {
                // The block holds the record count as a 4-byte int plus 9 bytes per record (1-byte
                // kind and two 4-byte positions); three records give 4 + 27 = 31.
                PropertyManager.SaveStateHeader(savedPropertyManagers,
                    level, index, 4 + _operations.Count * (4 + 4 + 1));

                //1. save current operations count
                _operations.Reverse();
                savedPropertyManagers.Write(_operations.Count);

                //2. save all operations
                foreach (Operation operation in _operations)
                {
                    ReverseOperation(operation);
                    savedPropertyManagers.Write((byte)operation.Code);
                    savedPropertyManagers.Write(operation.Index);
                    savedPropertyManagers.Write(operation.Index2);
                }

                // The reversed log is replayed on a copy, so the collection keeps its items while
                // nested items are saved in the order the copy ends up in.
                List<T> resultOfOperations = new List<T>();
                resultOfOperations.AddRange(Items);
                Adjust(resultOfOperations);

                saveTarget = resultOfOperations;

                isAnyPropertyDirty = true;
                isAnyPropertySet = true;
                // Marks the stored log as already reversed, which blocks the first branch on the
                // next call.
                _isAnyPropertyDirty = true;
            }
            else
            {
                // No operation block follows; the dirty result still reports whether anything was
                // logged.
                PropertyManager.SaveStateHeader(savedPropertyManagers,
                    level, index, 0 /*block_size*/);

                isAnyPropertyDirty =
                    _operations != null && _operations.Count > 0;

                isAnyPropertySet = true;
            }

            //3. save items nested properties
            int itemIndex = 0;
            // itemIndex advances only for container items, so the indexes written here count
            // containers, not list positions, and RestorePropertyManagers counts them the same
            // way.
            foreach (object item in saveTarget)
            {
                IPropertyManagerContainer ipmc = item as IPropertyManagerContainer;
                if (ipmc != null)
                {
                    //apply for nested objects
                    bool isAnyPropertySetNested;
                    bool isAnyPropertyDirtyNested;
                    ipmc.ResolveNestedProperties(savedPropertyManagers,
                        level + 1, itemIndex++, reverseOperations,
                        out isAnyPropertySetNested, out isAnyPropertyDirtyNested);

                    isAnyPropertySet |= isAnyPropertySetNested;
                    isAnyPropertyDirty |= isAnyPropertyDirtyNested;
                }
            }
        }

        /// <summary>
        /// Inverts one record in place: Insert and Remove swap kinds, and Swap2 exchanges its two
        /// positions. Set and Clear are left as they are because the record holds no old value to
        /// bring back.
        /// </summary>
        static void ReverseOperation(Operation operation)
        {
            switch (operation.Code)
            {
                case OperationKind.Insert:
                    operation.Code = OperationKind.Remove;
                    break;

                case OperationKind.Set:
                    return;

                case OperationKind.Remove:
                    operation.Code = OperationKind.Insert;
                    break;

                case OperationKind.Clear:
                    return;

                case OperationKind.Swap2:
                    //swap indices for reversed operation
                    int temp = operation.Index;
                    operation.Index = operation.Index2;
                    operation.Index2 = temp;
                    break;
            }
        }

        void IPropertyManagerContainer.ResolveNestedProperties(
            BinaryWriter savedPropertyManagers, int level, int index,
            bool reverseOperations,
            out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            this.ResolveNestedProperties(
                savedPropertyManagers, level, index, reverseOperations,
                out isAnyPropertySet, out isAnyPropertyDirty);
        }

        /// <summary>
        /// Reads this collection's block when the reader is positioned at it, replaces the log with
        /// the stored records, then restores each container item at level + 1.
        /// </summary>
        protected virtual void RestorePropertyManagers(
            BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            // Nested restores follow this copy, so reordering it to match the stored swaps leaves
            // the collection itself unchanged.
            List<T> buffer = new List<T>();
            buffer.AddRange(Items);

            if (PropertyManager.SynchronizeReader(savedPropertyManagers, level, index))
            {
                // LoadStateHeader overwrites level and index with the stored values, and the
                // nested calls below are based on these values, not on the ones passed in.
                int blockSize = PropertyManager.LoadStateHeader(
                    savedPropertyManagers, out level, out index);
                if (blockSize > 0)
                {
                    int count = savedPropertyManagers.ReadInt32();
                    _operations = new List<Operation>(count);
                    for (int i = 0; i < count; i++)
                    {
                        Operation operation = new Operation();
                        operation.Code = (OperationKind)savedPropertyManagers.ReadByte();
                        operation.Index = savedPropertyManagers.ReadInt32();
                        operation.Index2 = savedPropertyManagers.ReadInt32();

                        // An item now at an inserted position has no earlier state to restore, so
                        // it is asked to mark its own properties as set.
                        if (operation.Code == OperationKind.Insert && operation.Index < Items.Count)
                        {
                            IPropertyManagerContainer inserted =
                                (object)buffer[operation.Index] as IPropertyManagerContainer;
                            if (inserted != null)
                            {
                                inserted.MakeSetDirty();
                            }
                        }
                        else if (reverseOperations && operation.Code == OperationKind.Swap2
                            && operation.Index < buffer.Count && operation.Index2 < buffer.Count)
                        {
                            T temp = buffer[operation.Index];
                            buffer[operation.Index] = buffer[operation.Index2];
                            buffer[operation.Index2] = temp;
                        }

                        _operations.Add(operation);
                    }
                    // The log just read is treated as not yet reversed, so the next save may
                    // reverse it again.
                    _isAnyPropertyDirty = false;
                }
            }

            // Like the save side, itemIndex counts only container items.
            int itemIndex = 0;
            foreach (object item in buffer)
            {
                IPropertyManagerContainer pmc = item as IPropertyManagerContainer;

                if (pmc == null)
                {
                    continue;
                }

                pmc.RestorePropertyManagers(
                    savedPropertyManagers, level + 1, itemIndex++, reverseOperations);
            }
        }

        void IPropertyManagerContainer.RestorePropertyManagers(
            BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            this.RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
        }

        #endregion

        #region IPersistable Implementation

        [CLSCompliant(false)]
        protected virtual void Load(IPersistReader reader)
        {
            bool onlyName;
            // The current log is passed in as the existing value, and whatever the reader returns,
            // including null, replaces it and so decides whether logging stays on.
            _operations = (List<Operation>)reader.ReadCollection(
                "Operations", _operations, typeof(List<Operation>), typeof(Operation), out onlyName);
        }

        void IPersistable.Load(IPersistReader reader)
        {
            this.Load(reader);
        }

        [CLSCompliant(false)]
        protected virtual void Save(IPersistWriter writer)
        {
            // An empty log is written as null, so after loading it reads back as no log, and
            // logging is off.
            writer.WriteCollection("Operations",
                (_operations != null && _operations.Count > 0) ? _operations : null,
                typeof(List<Operation>), typeof(Operation));
        }

        void IPersistable.Save(IPersistWriter writer)
        {
            this.Save(writer);
        }

        #endregion
    }
}
