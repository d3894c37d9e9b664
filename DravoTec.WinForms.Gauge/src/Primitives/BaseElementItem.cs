namespace DravoTec.WinForms.Gauge.Primitives {
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Design;
    using System.Reflection;
    using SysaVo.WinForms.Internal; // For Store/Restore and UISpec
    using DravoTec.WinForms.Gauge.Customization;
    using DravoTec.WinForms.Gauge.Designer;
    using DravoTec.WinForms.Gauge.Designer.Services;

    /// <summary>Defines the shape of a basic component of indicators and scales.</summary>
    /// <preliminary/>
    [TypeConverter(typeof(ExpandableElementTypeConverter))]
    public class BaseElementItem : BaseElement, IElementItem, IGaugeServiceProviderContainer, IPropertyManagerContainer {
        /// <summary>
        /// m_collection and m_index change together through SetCollection.
        /// </summary>
        private ElementItemCollection m_collection;
        /// <summary>
        /// An index of -1 means the item is not bound to any collection.
        /// </summary>
        private int m_index;

        // Property manager to handle value types dirtiness and inheritance.
        // Must be declared after default values above.
        private PropertyManager Properties = new PropertyManager(PropertyNames, new int[0]);

        // Property names and indices.
        private static readonly string[] PropertyNames =
            new string[] { "Index" };
        /// <summary>
        /// Index must match the position of "Index" in PropertyNames.
        /// </summary>
        private static class PropertyIndex {
            public const int Index = 0;
        }
        /// <summary>This default constructor is internally called by all BaseElementItem inherited classes. Its internal aim is to help the undo/redo algorithms.</summary>
        internal BaseElementItem(Color color) : base(color) {
            // Init default member values with any default values
            m_index = -1;   // don't update Properties / PropertyManager, since we are at early constructor phase.
        }
        internal BaseElementItem() : this(Color.Empty) { }

        /// <summary>The gauge related to this element.</summary>
        internal override BaseGauge RelatedGauge {
            // Element items do not expose a related gauge; calling this always throws.
            get { throw new NotImplementedException("Should never be called."); }
        }

        /// <summary>Returns the ElementCollection object to which this BaseElementItem object is bound.</summary>
        ElementItemCollection IElementItem.Collection {
            get { return m_collection; }
        }

        /// <summary>Gets or sets the position of this BaseElementItem in the ElementCollection to which it is bound.</summary>
        /// <remarks>If the value read is -1, then this object has not yet been bound. Its binding will occur if added to an ElementCollection.</remarks>
        [DefaultValue(-1)]
        private int Index {
            get { return m_index; }
            // The setter records Index in the manager, so it is tracked for saving and dirtiness.
            set {
                m_index = Properties.Set(value, PropertyIndex.Index);
            }
        }

        /// <summary>Sets the collection to which this ElementItem is bound.</summary>
        /// <param name="collection">The collection to bind this ElementItem to or null to release this ElementItem.</param>
        /// <param name="index">The index this item should be bound to or -1.</param>
        void IElementItem.SetCollection(ElementItemCollection collection, int index) {
            // Binding and index must agree: a null collection needs -1 and a collection needs an
            // index of 0 or more; any other pair throws before any state changes.
            if ((collection == null && index != -1) || (collection != null && index < 0))
                throw new ArgumentException();

            // The field is written directly, bypassing the manager, so binding does not mark Index
            // as set or dirty.
            m_index = index;
            m_collection = collection;
        }

        private PropertyManager.ContainerCollection GetPropertyManagerContainers() {
            return null;
        }

        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty) {
            // The manager state is written at the current level and the base state at level + 1,
            // index 0; RestorePropertyManagers reads it back the same way.
            Properties.SaveState(savedPropertyManagers, level, index);
            // This adds the level without a checked add, unlike the border classes.
            base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
            isAnyPropertySet |= Properties.IsAnySet;
            isAnyPropertyDirty |= Properties.IsAnyDirty;
        }
        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations) {
            Properties.RestoreFromState(savedPropertyManagers, level, index);
            base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
        }
        protected override void ResetDirty() {
            base.ResetDirty();

            Properties.ResetDirty();
        }
        protected override void MakeSetDirty() {
            base.MakeSetDirty();

            Properties.MakeSetDirty();
        }

        // --- Save/Load implementation.

        /// <summary>
        /// Saves the BaseElementItem attributes.
        /// </summary>
        [CLSCompliant(false)]
        protected override void Save(IPersistWriter writer) {
            base.Save(writer); // Base method might do an early complete Save.

            // This flag is always false, so the early return never happens.
            bool completeSave = false;

            if (completeSave)
                return;

            IPersistBase persist = writer; // For Property: Style
            Properties.Save(writer);
            // Index is written only when the manager marks it as set, so items bound only through
            // SetCollection are not written.
            if (Properties.ShouldSerialize(writer, PropertyIndex.Index))
                writer.Write("Index", m_index);
        }

        /// <summary>
        /// Loads the BaseElementItem attributes.
        /// </summary>
        [CLSCompliant(false)]
        protected override void Load(IPersistReader reader) {
            base.Load(reader); // Base method might do an early complete Save.

            bool completeSave = false;

            if (completeSave)
                return;

            IPersistBase persist = reader; // For Property: Style
            Properties.Load(reader);
            // A full-style stream that lacks an entry means the value was at its default, so
            // missing entries fall back to defaults.
            bool readDefaults = (persist.Style & PersistableStyle.StyleDiff) == PersistableStyle.StyleFull;
            bool found = false;

            if (Properties.ShouldSerialize(reader, PropertyIndex.Index)) {
                int read = 0;
                found = reader.Read("Index", ref read);
                if (found)
                    m_index = Properties.Set(read, PropertyIndex.Index);
            }
            // A missing Index in a full-style stream resets it to -1 through the manager.
            if (readDefaults && !found)
                ResetIndex();
        }
        [Obfuscation(Exclude=true)]
        private bool ShouldSerializeIndex() {
            return Properties.IsSet(PropertyIndex.Index);
        }
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetIndex() {
            // Resetting returns the item to the unbound value -1 and clears its set state.
            m_index = Properties.Reset(PropertyIndex.Index, -1);
        }
    }
}
