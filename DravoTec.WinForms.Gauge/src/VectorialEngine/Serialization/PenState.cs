/*
 * Holds a pen's colour and thickness and persists them through a property manager that tracks the
 * two values by index. Values enter only through the constructor, Load or the Reset methods, and
 * each stores the value Properties hands back for the matching PropertyIndex slot. Save writes a
 * value only when the manager says it should be serialised. Load reads each value back and falls
 * back to its reset value when the read fails and the reader style lacks UseDefault. The
 * IPropertyManagerContainer members save, restore and adjust this one manager's flags, since there
 * are no nested containers.
 */
using System.Drawing;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Serialization
{
    internal sealed class PenState : IPersistable, IPropertyManagerContainer
    {
        // members
        private Color m_color;
        private float m_thickness;

        /// <summary>
        /// The names are ordered to match the PropertyIndex constants below, so a new property must
        /// be added to both at the same position.
        /// </summary>
        private static readonly string[] PropertyNames = new string[]
            {
                "Color",
                "Thickness",
            };

        private PropertyManager Properties = new PropertyManager(PropertyNames);

        private static class PropertyIndex
        {
            public const int Color = 0;
            public const int Thickness = 1;
        }

        /// <summary>
        /// Defaults to an empty colour and a thickness of 1.
        /// </summary>
        public PenState() : this(Color.Empty, 1f)
        {
        }

        // .ctor
        public PenState(Color penColor, float thickness)
        {
            m_thickness = Properties.Set(thickness, PropertyIndex.Thickness);
            m_color = Properties.Set(penColor, PropertyIndex.Color);
        }

        public Color Color
        {
            get
            {
                return m_color;
            }
        }

        public float Thickness
        {
            get
            {
                return m_thickness;
            }
        }

        // PropertyManager utilities
        private PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            // no nested containers
            return null;
        }

        /// <summary>
        /// Saves this manager's state at the given level and index, then reports its set and dirty
        /// flags. reverseOperations plays no part because there is nothing nested to walk.
        /// </summary>
        private void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index,
                                             bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            Properties.SaveState(savedPropertyManagers, level, index);

            isAnyPropertySet = Properties.IsAnySet;
            isAnyPropertyDirty = Properties.IsAnyDirty;
        }

        // members of the IPropertyManager interface

        void IPropertyManagerContainer.ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index,
                                                               bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            this.ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
        }

        private void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            Properties.RestoreFromState(savedPropertyManagers, level, index);
        }

        void IPropertyManagerContainer.RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index,
                                                         bool reverseOperations)
        {
            this.RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
        }

        private void ResetDirty()
        {
            Properties.ResetDirty();
        }

        void IPropertyManagerContainer.ResetDirty()
        {
            this.ResetDirty();
        }

        private void MakeSetDirty()
        {
            Properties.MakeSetDirty();
        }

        void IPropertyManagerContainer.MakeSetDirty()
        {
            this.MakeSetDirty();
        }

        // IPersistable methods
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

            // The manager's own data is written before the values, and Load reads it back in the
            // same order before it tests ShouldSerialize.
            this.Properties.Save(writer);
            PersistableStyle style = writer.Style;

            if (Properties.ShouldSerialize(writer, PropertyIndex.Color))
            {
                writer.Write("Color", m_color);
            }

            if (Properties.ShouldSerialize(writer, PropertyIndex.Thickness))
            {
                writer.Write("Thickness", m_thickness);
            }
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

            this.Properties.Load(reader);
            PersistableStyle style = reader.Style;

            // useDefault is true when the reader style does not carry UseDefault. Only then are
            // values that were skipped or failed to read put back to their reset values.
            bool useDefault = (style & PersistableStyle.UseDefault) == 0;
            bool readSuccessful;

            // readSuccessful is cleared before each property, so one property's result never
            // decides whether the next one is reset.
            readSuccessful = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.Color))
            {
                Color tmp = new Color();
                readSuccessful = reader.Read("Color", ref tmp);
                if (readSuccessful)
                {
                    // The loaded value is recorded under its index, and the field keeps what Set
                    // returns.
                    m_color = Properties.Set(tmp, PropertyIndex.Color);
                }
            }

            if (useDefault && !readSuccessful)
            {
                this.ResetColor();
            }

            readSuccessful = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.Thickness))
            {
                float tmp = 0;
                readSuccessful = reader.Read("Thickness", ref tmp);
                if (readSuccessful)
                {
                    m_thickness = Properties.Set(tmp, PropertyIndex.Thickness);
                }
            }

            if (useDefault && !readSuccessful)
            {
                this.ResetThickness();
            }
        }

        [System.Reflection.Obfuscation(Exclude = true)]
        bool ShouldSerializeColor()
        {
            // Follows the ShouldSerializeX/ResetX naming that System.ComponentModel looks up by
            // name. It reports whether Color is marked as set in the manager.
            return Properties.IsSet(PropertyIndex.Color);
        }
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public void ResetColor()
        {
            // Resets to Color.Empty, the same colour the parameterless constructor uses.
            this.m_color = Properties.Reset<Color>(PropertyIndex.Color, Color.Empty);
        }


        [System.Reflection.Obfuscation(Exclude = true)]
        bool ShouldSerializeThickness()
        {
            return Properties.IsSet(PropertyIndex.Thickness);
        }
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public void ResetThickness()
        {
            // Resets thickness to 0, which is default(float), while the parameterless constructor
            // starts at 1.
            this.m_thickness = Properties.Reset<float>(PropertyIndex.Thickness, default(float));
        }
    }
}
