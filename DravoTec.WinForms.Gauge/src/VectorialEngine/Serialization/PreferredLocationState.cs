/*
 * Holds a list of PreferredLocationMetaDatum entries and persists it as a single collection
 * property tracked by a property manager. The MetaData getter creates the list lazily, so the
 * field stays null until something reads it or Load assigns it. The property-manager operations
 * also walk into the list: each one wraps the field in a container collection and hands it this
 * manager, working one level deeper than this object. Save writes the whole list, and Load
 * replaces it only when the read succeeds.
 */
using System.Collections.Generic;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Serialization
{
    internal sealed class PreferredLocationState : IPersistable, IPropertyManagerContainer
    {
        // members
        private List<PreferredLocationMetaDatum> m_metaData;

        /// <summary>
        /// The single name lines up with PropertyIndex.MetaData = 0.
        /// </summary>
        private static readonly string[] PropertyNames = new string[]
            {
                "MetaData",
            };

        private PropertyManager Properties = new PropertyManager(PropertyNames, 0);

        private static class PropertyIndex
        {
            public const int MetaData = 0;
        }

        public PreferredLocationState()
        {
        }

        public List<PreferredLocationMetaDatum> MetaData
        {

            get
            {
                // Callers always get a list and never null, because the first read allocates an
                // empty one.
                if (m_metaData == null)
                {
                    m_metaData = new List<PreferredLocationMetaDatum>();
                }
                return m_metaData;
            }
        }

        // PropertyManager utilities
        private PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            // Holds one container that wraps the raw field and not the getter, so a list that has
            // never been created is passed as null.
            PropertyManager.ContainerCollection containers = new PropertyManager.ContainerCollection(1);


            containers.Add(new PropertyManager.CollectionContainer<PreferredLocationMetaDatum>(this.m_metaData), PropertyIndex.MetaData);


            return containers;
        }

        private void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index,
                                             bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            Properties.SaveState(savedPropertyManagers, level, index);

            // Both flags start false, and the nested walk then builds them up through its ref
            // parameters.
            isAnyPropertySet = isAnyPropertyDirty = false;

            PropertyManager.ContainerCollection containers = this.GetPropertyManagerContainers();
            // Children are processed at level + 1 starting from index 0, while this object's own
            // state was saved at level and index. RestorePropertyManagers must use the same
            // numbering so each state is read back into the matching position.
            containers.ResolveNestedProperties(ref this.Properties, savedPropertyManagers, level + 1, 0, reverseOperations,
                                               ref isAnyPropertySet, ref isAnyPropertyDirty);
        }

        // members of the IPropertyManager interface

        void IPropertyManagerContainer.ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index,
                                                               bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {

            this.ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
        }

        private void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            // This object's state is restored first and the nested ones after, the same order in
            // which ResolveNestedProperties saved them.
            this.Properties.RestoreFromState(savedPropertyManagers, level, index);
            PropertyManager.ContainerCollection containers = this.GetPropertyManagerContainers();
            containers.RestorePropertyManagers(ref this.Properties, savedPropertyManagers, level + 1, 0, reverseOperations);
        }

        void IPropertyManagerContainer.RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index,
                                                         bool reverseOperations)
        {
            this.RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
        }

        private void ResetDirty()
        {
            // Dirty flags are cleared through the container collection, which gets this object's
            // manager by ref.
            PropertyManager.ContainerCollection containers = this.GetPropertyManagerContainers();
            containers.ResetDirty(ref this.Properties);
        }

        void IPropertyManagerContainer.ResetDirty()
        {
            this.ResetDirty();
        }

        private void MakeSetDirty()
        {
            PropertyManager.ContainerCollection containers = this.GetPropertyManagerContainers();
            containers.MakeSetDirty(ref this.Properties);
        }

        void IPropertyManagerContainer.MakeSetDirty()
        {
            this.MakeSetDirty();
        }

        // IPersite methods
        void IPersistable.Save(IPersistWriter writer)
        {
            this.Save(writer);
        }

        private void Save(IPersistWriter writer)
        {
            bool useWriteStyle = false;

            if (useWriteStyle)

            {
                return;
            }

            Properties.Save(writer);
            PersistableStyle style = writer.Style;

            // The list type and the element type are passed along so the reader can rebuild the
            // same kind of list. The field is passed directly, so a list never touched through
            // MetaData is passed as null.
            writer.WriteCollection("MetaData", m_metaData, typeof(List<PreferredLocationMetaDatum>), typeof(PreferredLocationMetaDatum));

        }

        void IPersistable.Load(IPersistReader reader)
        {
            this.Load(reader);
        }

        private void Load(IPersistReader reader)
        {
            bool useReadStyle = false;

            if (useReadStyle)

            {
                return;
            }

            Properties.Load(reader);
            PersistableStyle style = reader.Style;


            bool useDefault = (style & PersistableStyle.UseDefault) == 0;

            bool readSuccessful;

            readSuccessful = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.MetaData))
            {
                // The current list is passed in along with the types, and m_metaData is replaced
                // only when the read reports success.
                List<PreferredLocationMetaDatum> tmp = (List<PreferredLocationMetaDatum>)reader.ReadCollection("MetaData", m_metaData,
                                        typeof(List<PreferredLocationMetaDatum>), typeof(PreferredLocationMetaDatum),                        out readSuccessful);
                if (readSuccessful)
                {
                    m_metaData=tmp;
                }
            }


            if (useDefault && !readSuccessful)
            {
                // When the reader style lacks UseDefault, a failed or skipped read drops the list,
                // and the getter creates a fresh empty one on the next access.
                m_metaData = null;
            }
        }
    }

}
