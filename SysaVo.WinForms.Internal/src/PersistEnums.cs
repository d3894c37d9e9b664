using System;
using System.Reflection;

namespace SysaVo.WinForms.Internal
{
    /// <summary>
    /// How a stream is being written or read (SerializerBase.Style).
    /// </summary>
    /// <remarks>
    /// KeepOldValues (bit 0) is the one flag that the Load methods test for "values missing from
    /// the stream keep what the object already holds, instead of being reset to their defaults".
    /// The gauge code tests that same bit under other names (ClearOnRead, Difference, Dirty,
    /// LegacyDesigner, StyleDiff, ...), so those names are aliases of it. Default, PartialDefStyle
    /// and StyleFull are the empty style that these tests compare against.
    /// </remarks>
    [Flags]
    public enum PersistableStyle
    {
        None = 0,
        /// <summary>Missing values keep the current ones (set by the text readers).</summary>
        KeepOldValues = 0x0001,
        /// <summary>Names and text values instead of a compact binary stream: no property flag words.</summary>
        HumanReadable = 0x0002,
        /// <summary>The binary stream was written by the Java edition (version byte 1).</summary>
        Java = 0x0004,
        /// <summary>Values are stored as elements.</summary>
        Element = 0x0008,

        Default = None,
        PartialDefStyle = None,
        StyleFull = None,

        All = KeepOldValues,
        Additive = KeepOldValues,
        ClearOnRead = KeepOldValues,
        Compact = KeepOldValues,
        CompleteHierarchy = KeepOldValues,
        DefaultAndFullValues = KeepOldValues,
        Designer = KeepOldValues,
        Difference = KeepOldValues,
        Dirty = KeepOldValues,
        Full = KeepOldValues,
        IncludesProperties = KeepOldValues,
        LegacyDesigner = KeepOldValues,
        Load = KeepOldValues,
        NoDefaults = KeepOldValues,
        Partial = KeepOldValues,
        ProjectForCurrentVersion = KeepOldValues,
        PropertyCollectionsDirtyOnly = KeepOldValues,
        Reload = KeepOldValues,
        Reset = KeepOldValues,
        Secondary = KeepOldValues,
        Sizeable = KeepOldValues,
        Style = KeepOldValues,
        StyleDiff = KeepOldValues,
        StyleMerge = KeepOldValues,
        StyleSheet = KeepOldValues,
        Table = KeepOldValues,
        UseDefault = KeepOldValues,
    }

    /// <summary>
    /// Which properties a PropertyManager writes (SerializerBase.SerializationType).
    /// </summary>
    public enum SerializationType
    {
        /// <summary>Only properties that were set; the flag word written is the set flags.</summary>
        SerializeSetProperties = 0,
        /// <summary>Only properties changed since the last ResetDirty.</summary>
        SerializeDirtyProperties = 1,
        /// <summary>Every property is written, and a reader reads every property whatever the stored flags say.</summary>
        CompatibilityMode = 2,
        /// <summary>Every property is written (gauge and vector image files).</summary>
        Gauge = 3,
    }

    /// <summary>
    /// Passed to SerializerBase.CreateObjectDelegate to create an object of a type that has no
    /// empty constructor. The handler sets <see cref="Object"/>; null falls back to reflection.
    /// </summary>
    public class CreateSerializedObjectEventArgs : EventArgs
    {
        private readonly Type type;
        private readonly Assembly assembly;

        public CreateSerializedObjectEventArgs(Type type, Assembly assembly)
        {
            this.type = type;
            this.assembly = assembly;
        }

        /// <summary>The type to create.</summary>
        public Type Type { get { return type; } }

        /// <summary>The main assembly being serialized.</summary>
        public Assembly Assembly { get { return assembly; } }

        /// <summary>The object created by the handler.</summary>
        public object Object { get; set; }
    }
}
