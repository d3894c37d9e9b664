/*
 * Represents a radial cap style as a value that holds a display name and, for built-in caps, a
 * boxed member of the internal NativeStyle enum. It works the same way as RadialBorderStyle. The
 * public constructor trims and lower-cases a name and looks it up in a shared table built on first
 * use, and passes unknown names to ResourceLibrary.Current as custom styles. Static properties
 * create the 21 built-in caps directly. An unset default value becomes Cap01 when Name, the native
 * value or Save is first used, and every comparison uses Name alone.
 */
namespace DravoTec.WinForms.Gauge {
    using System;
    using SysaVo.WinForms.Internal;
    using DravoTec.WinForms.Gauge.Customization;
    using DravoTec.WinForms.Gauge.Primitives;
    using System.Collections;
    using System.ComponentModel;

    [
        TypeConverter(typeof(RadialCapStyleTypeConverter)),
        StyleCategory(@"Fixed, Rotating"),
        StyleDescription("Radial Cap")
    ]
    public struct RadialCapStyle : IStyle, IComparable, SysaVo.WinForms.Internal.IPersistable {
        private string m_styleName;
        private Enum   m_nativeStyle;
        
        /// <summary>
        /// Holds 18 fixed caps followed by 3 rotating ones, matching the 21 keys in FillHash. Save
        /// writes a member's ulong value, so changing the order changes the number written for a
        /// given cap.
        /// </summary>
        internal enum NativeStyle {
            Cap01,
            Cap02,
            Cap03,
            Cap04,
            Cap05,
            Cap06,
            Cap07,
            Cap08,
            Cap09,
            Cap10,
            Cap11,
            Cap12,
            Cap13,
            Cap14,
            Cap15,
            Cap16,
            Cap17,
            Cap18,
            RotatingCap01,
            RotatingCap02,
            RotatingCap03
        }

        /// <summary>
        /// Keys are lower-case to match the constructor's lookup, so "ROTATINGCAP01" and "
        /// RotatingCap01 " both find NativeStyle.RotatingCap01.
        /// </summary>
        private static void FillHash() {
            s_hash = new Hashtable();

            s_hash["cap01"] = NativeStyle.Cap01;
            s_hash["cap02"] = NativeStyle.Cap02;
            s_hash["cap03"] = NativeStyle.Cap03;
            s_hash["cap04"] = NativeStyle.Cap04;
            s_hash["cap05"] = NativeStyle.Cap05;
            s_hash["cap06"] = NativeStyle.Cap06;
            s_hash["cap07"] = NativeStyle.Cap07;
            s_hash["cap08"] = NativeStyle.Cap08;
            s_hash["cap09"] = NativeStyle.Cap09;
            s_hash["cap10"] = NativeStyle.Cap10;
            s_hash["cap11"] = NativeStyle.Cap11;
            s_hash["cap12"] = NativeStyle.Cap12;
            s_hash["cap13"] = NativeStyle.Cap13;
            s_hash["cap14"] = NativeStyle.Cap14;
            s_hash["cap15"] = NativeStyle.Cap15;
            s_hash["cap16"] = NativeStyle.Cap16;
            s_hash["cap17"] = NativeStyle.Cap17;
            s_hash["cap18"] = NativeStyle.Cap18;
            s_hash["rotatingcap01"] = NativeStyle.RotatingCap01;
            s_hash["rotatingcap02"] = NativeStyle.RotatingCap02;
            s_hash["rotatingcap03"] = NativeStyle.RotatingCap03;
        }

        public RadialCapStyle(string styleName) {
            if (null == styleName)
                throw new ArgumentNullException("styleName");

            if (styleName.Trim() == string.Empty)
                throw new ArgumentException("The style name should not be an empty string.", "styleName");
            // Stored untrimmed, so Name and equality see exactly what the caller passed.
            m_styleName = styleName;

            // The table is built at most once, under s_lock; the outer check avoids taking the
            // lock on later calls.
            if (null == s_hash) {
                lock (s_lock) {
                    if (null == s_hash)
                        FillHash();
                }
            }
            // A missing key yields null from the Hashtable, which marks the value as custom and
            // starts the ResourceLibrary lookup below. A failure there becomes an
            // ArgumentException naming styleName.
            m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];
            if (false == BuiltIn) {
                try {
                    ResourceLibrary.Current.ResolveCustomStyle(this);
                }
                catch (Exception e) {
                    throw new ArgumentException("The name of the style is not valid.", "styleName", e);
                }
            }
        }

        /// <summary>
        /// Skips validation and the table; only the static properties call it.
        /// </summary>
        private RadialCapStyle(string styleName, NativeStyle nativeStyle) {
            m_styleName  = styleName;
            m_nativeStyle = nativeStyle;
        }

        public static RadialCapStyle[] GetBuiltInStyles() {
            return (RadialCapStyle[])StyleUtils.GetBuiltInStylesInArray(typeof(RadialCapStyle)).ToArray(typeof(RadialCapStyle));
        }

        [ StyleMappingCategory(0) ]
        public static RadialCapStyle  Cap01                { get { return new RadialCapStyle("Cap01", NativeStyle.Cap01); } }
        public static RadialCapStyle  Cap02                { get { return new RadialCapStyle("Cap02", NativeStyle.Cap02); } }
        public static RadialCapStyle  Cap03                { get { return new RadialCapStyle("Cap03", NativeStyle.Cap03); } }
        public static RadialCapStyle  Cap04                { get { return new RadialCapStyle("Cap04", NativeStyle.Cap04); } }
        public static RadialCapStyle  Cap05                { get { return new RadialCapStyle("Cap05", NativeStyle.Cap05); } }
        public static RadialCapStyle  Cap06                { get { return new RadialCapStyle("Cap06", NativeStyle.Cap06); } }
        public static RadialCapStyle  Cap07                { get { return new RadialCapStyle("Cap07", NativeStyle.Cap07); } }
        public static RadialCapStyle  Cap08                { get { return new RadialCapStyle("Cap08", NativeStyle.Cap08); } }
        public static RadialCapStyle  Cap09                { get { return new RadialCapStyle("Cap09", NativeStyle.Cap09); } }
        public static RadialCapStyle  Cap10                { get { return new RadialCapStyle("Cap10", NativeStyle.Cap10); } }
        public static RadialCapStyle  Cap11                { get { return new RadialCapStyle("Cap11", NativeStyle.Cap11); } }
        public static RadialCapStyle  Cap12                { get { return new RadialCapStyle("Cap12", NativeStyle.Cap12); } }
        public static RadialCapStyle  Cap13                { get { return new RadialCapStyle("Cap13", NativeStyle.Cap13); } }
        public static RadialCapStyle  Cap14                { get { return new RadialCapStyle("Cap14", NativeStyle.Cap14); } }
        public static RadialCapStyle  Cap15                { get { return new RadialCapStyle("Cap15", NativeStyle.Cap15); } }
        public static RadialCapStyle  Cap16                { get { return new RadialCapStyle("Cap16", NativeStyle.Cap16); } }
        public static RadialCapStyle  Cap17                { get { return new RadialCapStyle("Cap17", NativeStyle.Cap17); } }
        public static RadialCapStyle  Cap18                { get { return new RadialCapStyle("Cap18", NativeStyle.Cap18); } }

        [ StyleMappingCategory(1) ]
        public static RadialCapStyle  RotatingCap01        { get { return new RadialCapStyle("RotatingCap01", NativeStyle.RotatingCap01); } }
        public static RadialCapStyle  RotatingCap02        { get { return new RadialCapStyle("RotatingCap02", NativeStyle.RotatingCap02); } }
        public static RadialCapStyle  RotatingCap03        { get { return new RadialCapStyle("RotatingCap03", NativeStyle.RotatingCap03); } }

        /// <summary>
        /// Only a default value reaches the body. It sets Cap01 and takes the name from the table
        /// key, so the name becomes "cap01" instead of the "Cap01" of the static property, and the
        /// two compare unequal.
        /// </summary>
        private void UpdateDefaultStyle() {
            if (null == m_styleName) {
                #pragma warning disable 643
                // Constructed only so that s_hash is filled before the loop.
                new RadialCapStyle("Cap01");
                #pragma warning restore 643
                m_nativeStyle = NativeStyle.Cap01;
                foreach (DictionaryEntry entry in s_hash) {
                    if ((NativeStyle)entry.Value == NativeStyle.Cap01) {
                        m_styleName = (string)entry.Key;
                        break;
                    }
                }
            }
        }

        public string Name               { get { UpdateDefaultStyle();  return m_styleName; }  }
        Enum IStyle.NativeStyleValue     { get { UpdateDefaultStyle();  return m_nativeStyle;      } }

        /// <summary>
        /// Reads the field directly, so a default value is not built-in until a member that calls
        /// UpdateDefaultStyle has run.
        /// </summary>
        public bool BuiltIn {
            get { return null != m_nativeStyle; }
        }    
        
        public static bool operator == (RadialCapStyle lhs, RadialCapStyle rhs) {
            return (lhs.Name == rhs.Name);
        }

        public static bool operator != (RadialCapStyle lhs, RadialCapStyle rhs) {
            return !(lhs == rhs);
        }

        /// <summary>
        /// Restores both fields without validation; because the enum read is boxed, BuiltIn is true
        /// after any successful Load.
        /// </summary>
        void IPersistable.Load(IPersistReader reader) {
            bool important;
            m_nativeStyle = (NativeStyle)reader.ReadEnum("NativeStyle", typeof(NativeStyle), out important);
            reader.Read("Name", ref m_styleName);
        }

        void IPersistable.Save(IPersistWriter writer) {
            // A custom style holds no NativeStyle and writes Cap01.
            UpdateDefaultStyle();
            // A null native style, meaning a custom cap, is written as Cap01, while its real name
            // still follows under "Name".
            writer.WriteEnum("NativeStyle", m_nativeStyle == null ? (ulong)NativeStyle.Cap01 : (ulong)(NativeStyle)m_nativeStyle, typeof(NativeStyle));
            writer.Write("Name", m_styleName);
        }

        public override int GetHashCode() {
            return Name.GetHashCode();
        }

        public static explicit operator string(RadialCapStyle style) {
            return style.Name;
        }

        /// <summary>
        /// Goes through the public constructor, so it throws for a null or blank name, or for an
        /// unknown name that ResourceLibrary cannot resolve.
        /// </summary>
        public static implicit operator RadialCapStyle(string styleName) {
            return new RadialCapStyle(styleName);
        }

        /// <summary>
        /// A string argument is compared case-sensitively with Name; any other type, including
        /// null, gives false.
        /// </summary>
        public override bool Equals(object obj) {
            if (obj is string) {
                return Name == (string)obj;
            }
            else if (obj is RadialCapStyle) {
                return Name == ((RadialCapStyle)obj).Name;
            }
            return false;
        }

        public override string ToString() {
            return Name;
        }

        /// <summary>
        /// String.CompareTo compares by the current culture. A null argument returns 1, and an
        /// argument that is neither a style nor a string throws ArgumentException.
        /// </summary>
        int IComparable.CompareTo(object obj) {
            if (obj is RadialCapStyle) {
                return Name.CompareTo(((RadialCapStyle)obj).Name);
            }
            else {
                return Name.CompareTo(obj);
            }
        }        

        /// <summary>
        /// Shared lookup table, null until the first public-constructor call fills it through
        /// FillHash.
        /// </summary>
        private static Hashtable  s_hash = null;
        private static object     s_lock = new object();
    }
}
