using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Reflection;

namespace SysaVo.WinForms.Internal
{
    /// <summary>
    /// The base class for internal helper classes to serialize and persist SysaVo components.
    /// </summary>
    public abstract class SerializerBase
    {
        #region Members

        /// <summary>
        /// Defines the default font size of SysaVo components as 8 points.
        /// </summary>
        public const int DefaultFontSize = 8;

        /// <summary>
        /// Defines the default name of the font of SysaVo components as Segoe UI.
        /// </summary>
        public const string DefaultFontName = "Segoe UI";

        private Version defaultAssemblyVersion;
        private System.Collections.Generic.Dictionary<string, Version> assemblyVersions;
        private PersistableStyle style;
        private int fileContents;
        private int fileVersion;
        private SerializationType serializationType;
        private EventHandler createDelegate;
        private Assembly mainAssembly;
        private string mainAssemblyName;
        private string mainNamespace;

        private static PointConverter pointConverter;
        private static SizeConverter sizeConverter;
        private static CultureInfoConverter cultureConverter;
        private static readonly string[] availableComponents = new[] { "NetIEClient", "ReportingServices", "WebForms", "WinForms" };

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes the object.
        /// </summary>
        public SerializerBase()
        {
            // Int32.MaxValue is the starting value, so FileContents begins with every bit set.
            FileContents = Int32.MaxValue;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets how the object should be serialized.
        /// </summary>
        public PersistableStyle Style { get { return style; } set { style = value; } }

        /// <summary>
        /// Gets or sets the file contents being saved/loaded.
        /// </summary>
        public int FileContents { get { return fileContents; } set { fileContents = value; } }

        /// <summary>
        /// Gets or sets the version of the file being saved/loaded.
        /// </summary>
        public int FileVersion { get { return fileVersion; } set { fileVersion = value; } }

        /// <summary>
        /// Gets or sets what type of serialization should be used.
        /// </summary>
        public SerializationType SerializationType { get { return serializationType; } set { serializationType = value; } }

        /// <summary>
        /// Gets or sets a method that can be used to serialize objects that have a missing empty constructor.
        /// </summary>
        public EventHandler CreateObjectDelegate { get { return createDelegate; } set { createDelegate = value; } }

        /// <summary>
        /// Gets the main assembly being serialized.
        /// </summary>
        protected Assembly MainAssembly { get { return mainAssembly; } private set { mainAssembly = value; } }

        /// <summary>
        /// Gets the assembly name of <see cref="MainAssembly"/>.
        /// </summary>
        protected string MainAssemblyName { get { return mainAssemblyName; } set { mainAssemblyName = value; } }

        /// <summary>
        /// Gets the main namespace being serialized.
        /// </summary>
        protected string MainNamespace { get { return mainNamespace; } private set { mainNamespace = value; } }

        private System.Collections.Generic.Dictionary<string, Version> AssemblyVersions
        {
            get { if (assemblyVersions == null) assemblyVersions = new System.Collections.Generic.Dictionary<string, Version>(); return assemblyVersions; }
        }

        #endregion
        #region Methods

        /// <summary>
        /// Adds an assembly reference to the list of such to keep versioning information  of external assemblies.
        /// </summary>
        /// <param name="assemblyName">The assembly name.</param>
        public void AddAssemblyReference(AssemblyName assemblyName)
        {
            // A repeated name overwrites the earlier version, so the last call wins.
            AssemblyVersions[assemblyName.Name] = assemblyName.Version;
        }

        /// <summary>
        /// Adds an assembly reference to the list of such to keep versioning information of external assemblies.
        /// </summary>
        /// <param name="name">The assembly name without extension.</param>
        /// <param name="version">The assembly version.</param>
        public void AddAssemblyReference(string name, Version version)
        {
            AssemblyVersions[name] = version;
        }

        /// <summary>
        /// Initializes the default components of the base serializer.
        /// </summary>
        /// <param name="mainObject">The main object being serialized.</param>
        protected void Start(object mainObject)
        {
            // A null main object leaves MainAssembly, MainNamespace and MainAssemblyName unset,
            // but the executing assembly is still recorded.
            if (mainObject != null)
            {
                Type type = mainObject.GetType();
                MainAssembly = type.Assembly;
                MainNamespace = type.Namespace;
                AssemblyName an = MainAssembly.GetName();
                MainAssemblyName = an.Name;
                AddAssemblyReference(an);
            }

            // Always recorded, so names that point back to this library can be resolved with its
            // version.
            AddAssemblyReference(Assembly.GetExecutingAssembly().GetName());
        }

        /// <summary>
        /// Worked out once and cached. While MainAssemblyName is null it stays null and is worked
        /// out again on the next call.
        /// </summary>
        private System.Version DefaultAssemblyVersion
        {
            get
            {
                if (defaultAssemblyVersion == null)
                {
                    if (MainAssemblyName != null)
                    {
                        // Prefers the recorded version of the main assembly, with its name mapped
                        // to the current component type, and otherwise uses the executing
                        // assembly's version.
                        if (!AssemblyVersions.TryGetValue(ReplaceComponentType(MainAssemblyName), out defaultAssemblyVersion))
                        {
                            defaultAssemblyVersion = Assembly.GetExecutingAssembly().GetName().Version;
                        }
                    }
                }
                return defaultAssemblyVersion;
            }
        }
        
        /// <summary>
        /// Gets a type from the given assembly, falling back to built-in array types.
        /// </summary>
        /// <param name="assembly">The assembly to search.</param>
        /// <param name="typeName">The full name of the type.</param>
        /// <returns>The type found, or null.</returns>
        protected static Type GetTypeFromAssembly(Assembly assembly, string typeName)
        {
            Type type = assembly.GetType(typeName);
            if (type != null) return type;
            // Only int[] and double[] are recognised when the assembly does not hold the type; any
            // other name gives null.
            if (typeName.EndsWith("[]") && typeName.StartsWith("System."))
            {
                // Strips the "System." prefix (7 characters) and the "[]" suffix (2 more, 9 in
                // all). For "System.Int32[]", which has length 14, Substring(7, 5) gives "Int32".
                typeName = typeName.Substring(7, typeName.Length - 9);
                switch (typeName)
                {
                    case "Int32": return typeof(int[]);
                    case "Double": return typeof(double[]);
                }
            }
            return null;
        }

        /// <summary>
        /// Creates an instance of the given type through the creation delegate or its empty constructor.
        /// </summary>
        /// <param name="type">The type to create.</param>
        /// <param name="createDelegate">An optional method that creates the object.</param>
        /// <param name="mainAssembly">The main assembly being serialized.</param>
        /// <returns>The created object, or null.</returns>
        protected static object GetUninitializedObject(Type type, EventHandler createDelegate, Assembly mainAssembly)
        {
            // Arrays are never created here, so null is returned for them before the delegate or
            // any constructor is tried.
            if (type.IsArray) return null;
            // The delegate gets the first chance, so it can supply objects for types that have no
            // empty constructor. A null Object from it falls through to reflection.
            if (createDelegate != null)
            {
                var args = new CreateSerializedObjectEventArgs(type, mainAssembly);
                createDelegate(null, args);
                object result = args.Object;
                if (result != null) return result;
            }
            // Non-public constructors are included, so types that hide their empty constructor can
            // still be created while loading.
            var c = type.GetConstructor(System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance, null, System.Type.EmptyTypes, null);
            if (c != null)
            {
                return c.Invoke(BindingFlags.Default, null, new object[] { }, null);
            }
            // Only IPersistable types make a missing empty constructor an error. Any other type
            // just yields null.
            if (type.GetInterface(typeof(IPersistable).FullName) != null)
            {
                throw new MissingMethodException("Empty constructor could not be found for type " + type.FullName + " and it is required for serialization");
            }
            return null;
        }

        /// <summary>
        /// Resolves or fixes a namespace name for the current component type.
        /// </summary>
        /// <param name="nameSpace">The namespace to resolve.</param>
        /// <returns>The resolved namespace.</returns>
        protected static string ResolveNamespace(string nameSpace) { return ReplaceComponentType(nameSpace); }

        /// <summary>
        /// Gets the string that identifies a component type such as "WinForms".
        /// </summary>
        protected static string ComponentType { get { return "WinForms"; } }

        /// <summary>
        /// Checks wether or not the given type is a built-in type.
        /// </summary>
        /// <param name="type">The type to check.</param>
        /// <returns>True if the type is a built-in type.</returns>
        protected static bool IsBuiltInType(Type type)
        {
            // Point and Color count as built-in here, besides primitives and string, but Size does
            // not.
            return type.IsPrimitive || type == typeof(string) || type == typeof(Point) || type == typeof(Color);
        }

        /// <summary>
        /// Reads up to count digits starting at index and advances index past each one it consumes,
        /// so consecutive calls walk along one string. It stops at the first character that is not
        /// a digit of the chosen base and leaves index on it. For "1F" in hex: 1, then 1*16+15 =
        /// 31.
        /// </summary>
        private static int hexConvert(string data, ref int index, int count, bool hex)
        {
            int result = 0;
            int shift = hex ? 16 : 10;
            char c;
            for (int i = 0; i < count; ++i)
            {
                c = data[index];
                if (c >= '0' && c <= '9') result = result * shift + (int)(c - 48);
                else if (!hex) break;
                else if (c >= 'A' && c <= 'F') result = result * shift + (int)(c - 65 + 10);
                else if (c >= 'a' && c <= 'f') result = result * shift + (int)(c - 97 + 10);
                else break;
                ++index;
            }
            return result;
        }

        private static string fixVersion(string typeName)
        {
            // Keeps only the text before the first comma. "X.Y, Version=..., Culture=..." becomes
            // "X.Y".
            int index = typeName.IndexOf(',');
            if (index != -1) typeName = typeName.Substring(0, index);
            return typeName;
        }

        /// <summary>
        /// Gets a default <see cref="System.Drawing.Font">font</see> for this library.
        /// </summary>
        /// <returns>A new font.</returns>
        public static Font DefaultFont()
        {
            // Every call returns a new Font, so each caller owns the one it gets and is
            // responsible for disposing it.
            return new Font(DefaultFontName, DefaultFontSize, FontStyle.Regular);
        }

        /// <summary>
        /// Gets a <see cref="TypeConverter"/> that converts a <see cref="Point"/> to string.
        /// </summary>
        protected static PointConverter PointConverter { get { if (pointConverter == null) pointConverter = new PointConverter(); return pointConverter; } }

        /// <summary>
        /// Gets a <see cref="TypeConverter"/> that converts a<see cref="Size"/> to string.
        /// </summary>
        protected static SizeConverter SizeConverter { get { if (sizeConverter == null) sizeConverter = new SizeConverter(); return sizeConverter; } }

        /// <summary>
        /// Gets a <see cref="TypeConverter"/> that converts a <see cref="CultureInfo"/> to string.
        /// </summary>
        protected static CultureInfoConverter CultureInfoConverter { get { if (cultureConverter == null) cultureConverter = new CultureInfoConverter(); return cultureConverter; } }

        /// <summary>
        /// Converts a string of the format "#RRGGBB" or "#AARRGGBB" to <see cref="System.Drawing.Color">Color</see>
        /// </summary>
        /// <param name="s">A string of the format "#RRGGBB" or "#AARRGGBB"</param>
        /// <returns>The converted color.</returns>
        public static Color StringToColor(string s)
        {
            // Surrounding whitespace is ignored.
            s = s.Trim();
            // A leading '#' means hex. Anything else is looked up as a known colour name through
            // Color.FromName.
            if (s[0] == '#')
            {
                int index = 1;
                // Only 6 or 8 hex digits after '#' are accepted. Any other length gives
                // Color.Black.
                switch (s.Length - 1)
                {
                    case 6:
                        {
                            // Each call reads two digits and moves index on by the digits it
                            // consumed. "#FF8000" gives r=255, g=128, b=0.
                            int r = hexConvert(s, ref index, 2, true);
                            int g = hexConvert(s, ref index, 2, true);
                            int b = hexConvert(s, ref index, 2, true);
                            return Color.FromArgb(r, g, b);
                        }
                    case 8:
                        {
                            // In the 8-digit form alpha comes first. "#80FF0000" gives a=128 with
                            // full red.
                            int a = hexConvert(s, ref index, 2, true);
                            int r = hexConvert(s, ref index, 2, true);
                            int g = hexConvert(s, ref index, 2, true);
                            int b = hexConvert(s, ref index, 2, true);
                            return Color.FromArgb(a, r, g, b);
                        }
                }
                return Color.Black;
            }
            return Color.FromName(s);
        }

        /// <summary>
        /// Resolves the name of an assembly.
        /// </summary>
        /// <param name="assemblyName">The assembly name.</param>
        /// <returns>The resolved assembly, or null.</returns>
        public static Assembly ResolveAssembly(string assemblyName) { return resolveAssembly(ref assemblyName); }
        /// <summary>
        /// Strips everything from the first comma, such as version and culture, and maps the
        /// component type before matching. The ref lets the public overload keep using that reduced
        /// name for its later lookups.
        /// </summary>
        private static Assembly resolveAssembly(ref string assemblyName)
        {
            assemblyName = fixVersion(assemblyName);
            assemblyName = ReplaceComponentType(assemblyName);
            switch (assemblyName)
            {
                // Core framework assemblies are taken from types already loaded instead of being
                // looked up by name.
                case "System":
                    return typeof(System.ComponentModel.PropertyDescriptor).Assembly;
                case "System.Drawing":
                    return typeof(System.Drawing.Color).Assembly;
                case "System.Windows.Forms":
                    return typeof(System.Windows.Forms.BorderStyle).Assembly;
                case "mscorlib":
                    return typeof(Int32).Assembly;
            }
            // System.Data.Linq is only accepted if it is already loaded in the AppDomain and
            // authorized. All other names give null here.
            if (assemblyName.StartsWith("System.Data.Linq"))
                return resolveAssembly(assemblyName);

            return null;
        }
        /// <summary>
        /// Matches the short name against assemblies already loaded in the current AppDomain. A
        /// match is returned only when AssemblyAuthorizer allows it.
        /// </summary>
        private static Assembly resolveAssembly(string assemblyName)
        {
            foreach (Assembly asm in AppDomain.CurrentDomain.GetAssemblies())
            {
                if (assemblyName == fixVersion(asm.FullName))
                {
                    if (AssemblyAuthorizer.IsAuthorized(new AssemblyName(asm.FullName)))
                        return asm;
                }
            }
            return null;
        }
        /// <summary>
        /// Resolves the name of an assembly.
        /// </summary>
        public Assembly ResolveAssembly(string assemblyName, bool matchAssembly)
        {
            // Known or already loaded assemblies are used first. Loading by name only happens when
            // that fails.
            var an = resolveAssembly(ref assemblyName);
            if (an != null)
                return an;

            AssemblyName an2 = new AssemblyName(assemblyName);
            // The invariant culture is set so that the neutral assembly is the one loaded.
            an2.CultureInfo = System.Globalization.CultureInfo.InvariantCulture;
            // With matchAssembly the version recorded through AddAssemblyReference is used, and
            // DefaultAssemblyVersion when there is none. Without it no version is set on the name.
            if (matchAssembly)
            {
                if (assemblyVersions != null)
                {
                    if (assemblyVersions.ContainsKey(assemblyName))
                    {
                        an2.Version = assemblyVersions[assemblyName];
                    }
                    else
                    {
                        an2.Version = DefaultAssemblyVersion;
                    }
                }
                else
                {
                    an2.Version = DefaultAssemblyVersion;
                }
            }
            Assembly asm;
            try
            {
                asm = AssemblyAuthorizer.LoadAssembly(an2);
            }
            catch (FileLoadException)
            {
                an = resolveAssembly(assemblyName);
                if (an != null)
                    return an;
                throw;
            }
            return asm;
        }

        /// <summary>
        /// Replaces the component type in the given name with the current component type.
        /// </summary>
        /// <param name="name">The name to convert.</param>
        /// <returns>The converted name.</returns>
        public static string ReplaceComponentType(string name)
        {
            var prefixes = new[] { "DravoTec.", "SysaVo.", };
            foreach (string s in prefixes)
            {
                //Convert names like DravoTec.WinForms or SysaVo.WinForms to the current component type.
                int index = name.IndexOf(s);
                if (index < 0) continue;
                // Takes the segment between the prefix and the next dot, or the end of the name. A
                // name with WebForms in that segment comes back with WinForms there instead, and
                // the rest of the name is kept.
                index += s.Length;
                int segmentEnd = name.IndexOf('.', index);
                if (segmentEnd < 0) segmentEnd = name.Length;
                string type = name.Substring(index, segmentEnd - index);
                // Array.BinarySearch only works while availableComponents stays sorted ordinally,
                // so any new entry must keep that order or lookups will miss it. Segments that are
                // not in the list are left unchanged.
                if (Array.BinarySearch(availableComponents, type) < 0) continue;
                name = name.Remove(index, segmentEnd - index);
                name = name.Insert(index, ComponentType);
                // Only the first prefix that matches a known component is rewritten.
                break;
            }
            return name;
        }
        #endregion
    }

    /// <summary>
    /// Represents an initialization serializer for internal use.
    /// </summary>
    [CLSCompliant(false)]
    public sealed class PersistInit : SerializerBase, IPersistReader
    {
        /// <summary>
        /// Objects already walked, compared by reference.
        /// </summary>
        System.Collections.Generic.Dictionary<object, object> objects;

        private sealed class IdentityComparer : System.Collections.Generic.IEqualityComparer<object>
        {
            bool System.Collections.Generic.IEqualityComparer<object>.Equals(object x, object y) { return ReferenceEquals(x, y); }
            int System.Collections.Generic.IEqualityComparer<object>.GetHashCode(object obj) { return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj); }
        }

        /// <summary>
        /// Initializes an instance.
        /// </summary>
        public PersistInit()
            : this(PersistableStyle.None)
        {
        }

        /// <summary>
        /// Initializes an instance.
        /// </summary>
        /// <param name="flags">The persist style.</param>
        public PersistInit(PersistableStyle flags)
        {
            this.Style = flags;
            this.objects = new System.Collections.Generic.Dictionary<object, object>(new IdentityComparer());
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref byte value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref bool value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref short value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref ushort value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref int value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref uint value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref long value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref ulong value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref double value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref float value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref string value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref System.Drawing.Font value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref DateTime value)
        {
            return false;
        }
        
        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref System.Drawing.Color value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref System.Drawing.Point value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref System.Drawing.Size value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref System.Drawing.Image value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref System.Globalization.CultureInfo value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of a simple property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="value"></param>
        /// <returns>bool</returns>
        public bool Read(string propertyName, ref System.Type value)
        {
            return false;
        }

        /// <summary>
        /// Reads the value of an enumeration property.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="enumType"></param>
        /// <param name="wasRead"></param>
        public ulong ReadEnum(string propertyName, Type enumType, out bool wasRead)
        {
            wasRead = false;
            return 0;
        }

        /// <summary>
        /// Reads an object of <see cref="IPersistable">IPersistable</see> type.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="reference"></param>
        /// <param name="type"></param>
        /// <param name="wasRead"></param>
        public object ReadObject(string propertyName, object reference, Type type, out bool wasRead)
        {
            object result;
            wasRead = false;
            // The lookup runs before Load, so shared references and cycles are loaded only once
            // and cannot recurse forever.
            if (reference == null) return null;
            // A reference seen before returns the same object and is not loaded again.
            if (objects.TryGetValue(reference, out result)) return result;
            objects.Add(reference, reference);
            IPersistable p = reference as IPersistable;
            if (p != null) p.Load(this);
            return reference;
        }

        /// <summary>
        /// Clears a collection and reads it as an <see cref="IPersistable">IPersistable</see> type.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="collection"></param>
        /// <param name="collectionType"></param>
        /// <param name="itemType"></param>
        /// <param name="wasRead"></param>
        public System.Collections.ICollection ReadCollection(string propertyName, System.Collections.ICollection collection, Type collectionType, Type itemType, out bool wasRead)
        {
            wasRead = false;
            if (collection == null) return null;
            IListPersist i = collection as IListPersist;
            // The collection is emptied before Load. Anything that is not an IListPersist must be
            // an IList, or the cast throws.
            if (i != null) i.Clear(); else ((System.Collections.IList)collection).Clear();
            IPersistable p = collection as IPersistable;
            if (p != null) p.Load(this);
            return collection;
        }

        /// <summary>
        /// Reads each item of an array as an <see cref="IPersistable">IPersistable</see> type.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="array"></param>
        /// <param name="arrayType"></param>
        /// <param name="itemType"></param>
        /// <param name="wasRead"></param>
        public Array ReadArray(string propertyName, Array array, Type arrayType, Type itemType, out bool wasRead)
        {
            wasRead = false;
            if (array == null) return null;
            // Each item is walked in place. wasRead ends up with the value from the last item,
            // which is false for an empty array.
            foreach (var o in array)
            {
                ReadObject(propertyName, o, itemType, out wasRead);
            }
            return array;
        }

        /// <summary>
        /// Accepts any signature, so loading always goes ahead.
        /// </summary>
        public bool Start(object mainObject, string signature)
        {
            return true;
        }

        /// <summary>
        /// Every element counts as present, so Load code walks into all nested elements.
        /// </summary>
        public bool OpenElement(string name)
        {
            return true;
        }

        public void CloseElement() { }

        public void Dispose() { }
    }

    /// <summary>
    /// Represents a base serializer for binary formats used by the SysaVo controls.
    /// </summary>
    public class PersistBinaryBase : SerializerBase
    {
        #region Members

        /// <summary>
        /// Marker values shared by binary formats built on this base.
        /// </summary>
        protected const long ValueZeroLong = 0L;

        protected const byte ValueZeroByte = 0;

        protected const byte ValueOneByte = 1;

        protected const byte ValueTwoByte = 2;

        protected const byte ValueThreeByte = 3;

        #endregion
        #region Constructor

        /// <summary>
        /// Initializes a new instance of PersistBinaryBase class.
        /// </summary>
        public PersistBinaryBase()
        {
        }
        #endregion

        #region Methods

        /// <summary>
        /// Virtual so that binary formats can track element nesting. By default every element
        /// counts as present.
        /// </summary>
        public virtual bool OpenElement(string name) { return true; }

        public virtual void CloseElement() { }

        #endregion
    }
}
