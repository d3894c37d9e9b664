/*
 * Represents a radial border style as a small value that holds a display name and, for built-in
 * styles, a boxed member of the internal NativeStyle enum. The public constructor trims and
 * lower-cases a name and looks it up in a shared table that is built on first use. A name not in
 * the table goes to ResourceLibrary.Current to be resolved as a custom style. The static
 * properties build built-in values directly and skip the table. A default value stays unset until
 * Name, the IStyle native value or Save runs UpdateDefaultStyle, and equality, hashing, ordering
 * and string conversion all use Name alone.
 */
namespace DravoTec.WinForms.Gauge {
    using System;
    using SysaVo.WinForms.Internal;
    using DravoTec.WinForms.Gauge.Customization;
    using DravoTec.WinForms.Gauge.Primitives;
    using System.Collections;
    using System.ComponentModel;

    [
        TypeConverter(typeof(RadialBorderStyleTypeConverter)),
        StyleCategory(@"Circular, Semi-Circular, Rectangular"),
        StyleDescription("Radial Border")    
    ]
    public struct RadialBorderStyle : IStyle, IComparable, SysaVo.WinForms.Internal.IPersistable {
        /// <summary>
        /// Holds the name exactly as the caller passed it, untrimmed and in its original casing. It
        /// is null only in a default-constructed value, until UpdateDefaultStyle runs.
        /// </summary>
        private string m_styleName;
        /// <summary>
        /// Holds a boxed NativeStyle for a built-in style, or null when the name was not found in
        /// s_hash; BuiltIn reads only this field.
        /// </summary>
        private Enum   m_nativeStyle;
        
        /// <summary>
        /// Its 32 members match the 32 keys in FillHash one to one. Save passes a member to the
        /// writer as ulong, so reordering or inserting members changes the number written for an
        /// existing style.
        /// </summary>
        internal enum NativeStyle {
            CircularBorder01,
            CircularBorder02,
            CircularBorder03,
            CircularBorder04,
            CircularBorder05,
            CircularBorder06,
            CircularBorder07,
            CircularBorder08,
            CircularBorder09,
            CircularBorder10,
            CircularBorder11,
            CircularBorder12,
            CircularBorder13,
            CircularBorder14,
            CircularBorder15,
            CircularBorder16,
            CircularBorder17,
            CircularBorder18,
            CircularBorder19,
            CircularBorder20,
            CircularBorder21,
            SemiCircularBorder01,
            SemiCircularBorder02,
            SemiCircularBorder03,
            SemiCircularBorder04,
            SemiCircularBorder05,
            SemiCircularBorder06,
            SemiCircularBorder07,
            RectangularBorder01,
            RectangularBorder02,
            RectangularBorder03,
            RectangularBorder04
        }

        /// <summary>
        /// Called only under s_lock from the public constructor. Keys are lower-case because the
        /// constructor lowers the name before lookup, so "CircularBorder01", " circularborder01 "
        /// and "CIRCULARBORDER01" all reach NativeStyle.CircularBorder01. Adding a style needs both
        /// a key here and an enum member.
        /// </summary>
        private static void FillHash() {
            s_hash = new Hashtable();
            s_hash["circularborder01"] = NativeStyle.CircularBorder01;
            s_hash["circularborder02"] = NativeStyle.CircularBorder02;
            s_hash["circularborder03"] = NativeStyle.CircularBorder03;
            s_hash["circularborder04"] = NativeStyle.CircularBorder04;
            s_hash["circularborder05"] = NativeStyle.CircularBorder05;
            s_hash["circularborder06"] = NativeStyle.CircularBorder06;
            s_hash["circularborder07"] = NativeStyle.CircularBorder07;
            s_hash["circularborder08"] = NativeStyle.CircularBorder08;
            s_hash["circularborder09"] = NativeStyle.CircularBorder09;
            s_hash["circularborder10"] = NativeStyle.CircularBorder10;
            s_hash["circularborder11"] = NativeStyle.CircularBorder11;
            s_hash["circularborder12"] = NativeStyle.CircularBorder12;
            s_hash["circularborder13"] = NativeStyle.CircularBorder13;
            s_hash["circularborder14"] = NativeStyle.CircularBorder14;
            s_hash["circularborder15"] = NativeStyle.CircularBorder15;
            s_hash["circularborder16"] = NativeStyle.CircularBorder16;
            s_hash["circularborder17"] = NativeStyle.CircularBorder17;
            s_hash["circularborder18"] = NativeStyle.CircularBorder18;
            s_hash["circularborder19"] = NativeStyle.CircularBorder19;
            s_hash["circularborder20"] = NativeStyle.CircularBorder20;
            s_hash["circularborder21"] = NativeStyle.CircularBorder21;
            s_hash["semicircularborder01"] = NativeStyle.SemiCircularBorder01;
            s_hash["semicircularborder02"] = NativeStyle.SemiCircularBorder02;
            s_hash["semicircularborder03"] = NativeStyle.SemiCircularBorder03;
            s_hash["semicircularborder04"] = NativeStyle.SemiCircularBorder04;
            s_hash["semicircularborder05"] = NativeStyle.SemiCircularBorder05;
            s_hash["semicircularborder06"] = NativeStyle.SemiCircularBorder06;
            s_hash["semicircularborder07"] = NativeStyle.SemiCircularBorder07;
            s_hash["rectangularborder01"] = NativeStyle.RectangularBorder01;
            s_hash["rectangularborder02"] = NativeStyle.RectangularBorder02;
            s_hash["rectangularborder03"] = NativeStyle.RectangularBorder03;
            s_hash["rectangularborder04"] = NativeStyle.RectangularBorder04;
        }

        /// <summary>
        /// Built-in names fill m_nativeStyle. Any other name must be accepted by
        /// ResourceLibrary.Current.ResolveCustomStyle, or construction fails.
        /// </summary>
        public RadialBorderStyle(string styleName) {
            if (null == styleName)
                throw new ArgumentNullException("styleName");

            // A whitespace-only name such as "   " is rejected here too, not just the empty
            // string.
            if (styleName.Trim() == string.Empty)
                throw new ArgumentException("The style name should not be an empty string.", "styleName");
            // The untrimmed input is stored, so " CircularBorder01" keeps its leading space in
            // Name and is not equal to CircularBorder01, even though both map to the same native
            // style.
            m_styleName = styleName;

            // Double-checked start-up: the outer test skips the lock once the table exists, and
            // the inner test stops a thread that waited on the lock from building it again.
            if (null == s_hash) {
                lock (s_lock) {
                    if (null == s_hash)
                        FillHash();
                }
            }
            // A Hashtable indexer returns null for a missing key, so an unknown name leaves
            // m_nativeStyle null and BuiltIn false instead of throwing.
            m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];
            if (false == BuiltIn) {
                try {
                    // Any failure in the custom-style lookup is rethrown as an ArgumentException
                    // on styleName, with the original exception kept as the inner one.
                    ResourceLibrary.Current.ResolveCustomStyle(this);
                }
                catch (Exception e) {
                    throw new ArgumentException("The name of the style is not valid.", "styleName", e);
                }
            }
        }

        /// <summary>
        /// Used only by the static properties. It skips validation and the table lookup, so the
        /// name keeps the PascalCase spelling given there.
        /// </summary>
        private RadialBorderStyle(string styleName, NativeStyle nativeStyle) {
            m_styleName  = styleName;
            m_nativeStyle = nativeStyle;
        }

        public static RadialBorderStyle[] GetBuiltInStyles() {
            // StyleUtils returns a list, which is copied here into a typed array.
            return (RadialBorderStyle[])StyleUtils.GetBuiltInStylesInArray(typeof(RadialBorderStyle)).ToArray(typeof(RadialBorderStyle));
        }

        /// <summary>
        /// Each static property returns a new value on every access; two reads still compare equal
        /// because == and Equals go by Name.
        /// </summary>
        [ StyleMappingCategory(0) ]
        public static RadialBorderStyle  CircularBorder01                 { get { return new RadialBorderStyle("CircularBorder01", NativeStyle.CircularBorder01);    } }
        public static RadialBorderStyle  CircularBorder02                 { get { return new RadialBorderStyle("CircularBorder02", NativeStyle.CircularBorder02);    } }
        public static RadialBorderStyle  CircularBorder03                 { get { return new RadialBorderStyle("CircularBorder03", NativeStyle.CircularBorder03);    } }
        public static RadialBorderStyle  CircularBorder04                 { get { return new RadialBorderStyle("CircularBorder04", NativeStyle.CircularBorder04);    } }
        public static RadialBorderStyle  CircularBorder05                 { get { return new RadialBorderStyle("CircularBorder05", NativeStyle.CircularBorder05);    } }
        public static RadialBorderStyle  CircularBorder06                 { get { return new RadialBorderStyle("CircularBorder06", NativeStyle.CircularBorder06);    } }
        public static RadialBorderStyle  CircularBorder07                 { get { return new RadialBorderStyle("CircularBorder07", NativeStyle.CircularBorder07);    } }
        public static RadialBorderStyle  CircularBorder08                 { get { return new RadialBorderStyle("CircularBorder08", NativeStyle.CircularBorder08);    } }
        public static RadialBorderStyle  CircularBorder09                 { get { return new RadialBorderStyle("CircularBorder09", NativeStyle.CircularBorder09);    } }
        public static RadialBorderStyle  CircularBorder10                 { get { return new RadialBorderStyle("CircularBorder10", NativeStyle.CircularBorder10);    } }
        public static RadialBorderStyle  CircularBorder11                 { get { return new RadialBorderStyle("CircularBorder11", NativeStyle.CircularBorder11);    } }
        public static RadialBorderStyle  CircularBorder12                 { get { return new RadialBorderStyle("CircularBorder12", NativeStyle.CircularBorder12);    } }
        public static RadialBorderStyle  CircularBorder13                 { get { return new RadialBorderStyle("CircularBorder13", NativeStyle.CircularBorder13);    } }
        public static RadialBorderStyle  CircularBorder14                 { get { return new RadialBorderStyle("CircularBorder14", NativeStyle.CircularBorder14);    } }
        public static RadialBorderStyle  CircularBorder15                 { get { return new RadialBorderStyle("CircularBorder15", NativeStyle.CircularBorder15);    } }
        public static RadialBorderStyle  CircularBorder16                 { get { return new RadialBorderStyle("CircularBorder16", NativeStyle.CircularBorder16);    } }
        public static RadialBorderStyle  CircularBorder17                 { get { return new RadialBorderStyle("CircularBorder17", NativeStyle.CircularBorder17);    } }
        public static RadialBorderStyle  CircularBorder18                 { get { return new RadialBorderStyle("CircularBorder18", NativeStyle.CircularBorder18);    } }
        public static RadialBorderStyle  CircularBorder19                 { get { return new RadialBorderStyle("CircularBorder19", NativeStyle.CircularBorder19);    } }
        public static RadialBorderStyle  CircularBorder20                 { get { return new RadialBorderStyle("CircularBorder20", NativeStyle.CircularBorder20);    } }
        public static RadialBorderStyle  CircularBorder21                 { get { return new RadialBorderStyle("CircularBorder21", NativeStyle.CircularBorder21);    } }

        [ StyleMappingCategory(1) ]
        public static RadialBorderStyle  SemiCircularBorder01             { get { return new RadialBorderStyle("SemiCircularBorder01", NativeStyle.SemiCircularBorder01);    } }
        public static RadialBorderStyle  SemiCircularBorder02             { get { return new RadialBorderStyle("SemiCircularBorder02", NativeStyle.SemiCircularBorder02);    } }
        public static RadialBorderStyle  SemiCircularBorder03             { get { return new RadialBorderStyle("SemiCircularBorder03", NativeStyle.SemiCircularBorder03);    } }
        public static RadialBorderStyle  SemiCircularBorder04             { get { return new RadialBorderStyle("SemiCircularBorder04", NativeStyle.SemiCircularBorder04);    } }
        public static RadialBorderStyle  SemiCircularBorder05             { get { return new RadialBorderStyle("SemiCircularBorder05", NativeStyle.SemiCircularBorder05);    } }
        public static RadialBorderStyle  SemiCircularBorder06             { get { return new RadialBorderStyle("SemiCircularBorder06", NativeStyle.SemiCircularBorder06);    } }
        public static RadialBorderStyle  SemiCircularBorder07             { get { return new RadialBorderStyle("SemiCircularBorder07", NativeStyle.SemiCircularBorder07);    } }

        [ StyleMappingCategory(2) ]
        public static RadialBorderStyle  RectangularBorder01              { get { return new RadialBorderStyle("RectangularBorder01", NativeStyle.RectangularBorder01);    } }
        public static RadialBorderStyle  RectangularBorder02              { get { return new RadialBorderStyle("RectangularBorder02", NativeStyle.RectangularBorder02);    } }
        public static RadialBorderStyle  RectangularBorder03              { get { return new RadialBorderStyle("RectangularBorder03", NativeStyle.RectangularBorder03);    } }
        public static RadialBorderStyle  RectangularBorder04              { get { return new RadialBorderStyle("RectangularBorder04", NativeStyle.RectangularBorder04);    } }

        /// <summary>
        /// Gives a default value, whose fields are both null, the CircularBorder01 style. The name
        /// is taken back from s_hash, so it becomes the lower-case key "circularborder01", which is
        /// not equal to RadialBorderStyle.CircularBorder01.Name under the case-sensitive == below.
        /// </summary>
        private void UpdateDefaultStyle() {
            // Either constructor always leaves a non-null name, so only default values take this
            // branch.
            if (null == m_styleName) {
                #pragma warning disable 643
                // Constructed only so that s_hash is filled before the loop below reads it.
                new RadialBorderStyle("CircularBorder01");
                #pragma warning restore 643
                m_nativeStyle = NativeStyle.CircularBorder01;
                // The scan stops at the first entry whose value is CircularBorder01; FillHash maps
                // that value from a single key.
                foreach (DictionaryEntry entry in s_hash) {
                    if ((NativeStyle)entry.Value == NativeStyle.CircularBorder01) {
                        m_styleName = (string)entry.Key;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Runs UpdateDefaultStyle first, so a default value never reports a null name to the
        /// members built on Name.
        /// </summary>
        public string Name               { get { UpdateDefaultStyle();  return m_styleName; } }
        Enum IStyle.NativeStyleValue     { get { UpdateDefaultStyle();  return m_nativeStyle;      } }

        /// <summary>
        /// Does not call UpdateDefaultStyle, so a default value reports false until Name,
        /// NativeStyleValue or Save has filled it in.
        /// </summary>
        public bool BuiltIn {
            get { return null != m_nativeStyle; }
        }    
        
        /// <summary>
        /// String == is ordinal and case-sensitive, so values made from "CircularBorder01" and
        /// "circularborder01" map to the same NativeStyle but are not equal.
        /// </summary>
        public static bool operator == (RadialBorderStyle lhs, RadialBorderStyle rhs) {
            return (lhs.Name == rhs.Name);
        }

        public static bool operator != (RadialBorderStyle lhs, RadialBorderStyle rhs) {
            return !(lhs == rhs);
        }

        /// <summary>
        /// Overwrites both fields straight from the reader, without the constructor's validation or
        /// custom-style lookup.
        /// </summary>
        void IPersistable.Load(IPersistReader reader) {
            bool important;
            // The value read is cast to NativeStyle and then boxed, so after Load m_nativeStyle is
            // never null. BuiltIn is therefore true even when the record was saved from a custom
            // style with the CircularBorder01 fallback.
            m_nativeStyle = (NativeStyle)reader.ReadEnum("NativeStyle", typeof(NativeStyle), out important);
            reader.Read("Name", ref m_styleName);
        }

        void IPersistable.Save(IPersistWriter writer) {
            // A default value is filled in first; a custom style holds no NativeStyle and writes
            // CircularBorder01.
            UpdateDefaultStyle();
            // For a built-in style the boxed enum is unboxed and written as its ulong value. The
            // name is written separately, so a custom style's name is kept even though its enum
            // slot holds the fallback.
            writer.WriteEnum("NativeStyle", BuiltIn ? (ulong)(NativeStyle)m_nativeStyle : (ulong)NativeStyle.CircularBorder01, typeof(NativeStyle));
            writer.Write("Name", m_styleName);
        }

        /// <summary>
        /// Hashes the same Name that Equals and == compare, so equal values get equal hash codes.
        /// </summary>
        public override int GetHashCode() {
            return Name.GetHashCode();
        }

        public static explicit operator string(RadialBorderStyle style) {
            return style.Name;
        }

        /// <summary>
        /// Lets a string be used where a style is expected. It runs the full public constructor, so
        /// a null, blank or unresolvable name throws here.
        /// </summary>
        public static implicit operator RadialBorderStyle(string styleName) {
            return new RadialBorderStyle(styleName);
        }

        /// <summary>
        /// A plain string is compared with Name directly, so Equals("CircularBorder01") is true for
        /// the built-in property but false for a default value, whose name is the lower-case table
        /// key.
        /// </summary>
        public override bool Equals(object obj) {
            if (obj is string) {
                return Name == (string)obj;
            }
            else if (obj is RadialBorderStyle) {
                return Name == ((RadialBorderStyle)obj).Name;
            }
            return false;
        }

        public override string ToString() {
            return Name;
        }

        /// <summary>
        /// Orders by Name with String.CompareTo, which compares by the current culture, unlike the
        /// ordinal == above.
        /// </summary>
        int IComparable.CompareTo(object obj) {
            if (obj is RadialBorderStyle) {
                return Name.CompareTo(((RadialBorderStyle)obj).Name);
            }
            else {
                // Any other argument goes to String.CompareTo(object): null gives 1, and an object
                // that is not a string throws ArgumentException.
                return Name.CompareTo(obj);
            }
        }        

        /// <summary>
        /// Shared by every value and null until the first public-constructor call;
        /// UpdateDefaultStyle relies on that call to get it built.
        /// </summary>
        private static Hashtable  s_hash = null;
        /// <summary>
        /// Guards only the one-time FillHash call.
        /// </summary>
        private static object     s_lock = new object();
    }
}
