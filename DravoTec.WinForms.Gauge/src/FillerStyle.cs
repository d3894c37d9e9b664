/*
 * Wraps a filler or repeater style name in a value type. A name that matches a built-in table
 * entry, ignoring case and surrounding spaces, maps to a NativeStyle member. Any other name goes
 * to ResourceLibrary.Current.ResolveCustomStyle, and if that fails the constructor throws
 * ArgumentException. One static Hashtable, built lazily under a lock, maps lowercase names to enum
 * members for every instance. The static properties build built-in values directly without
 * validation, and a default-initialized value fills itself in as Filler01 the first time Name or
 * NativeStyleValue is read. Equality, hashing, ordering and string conversion all work on Name,
 * and persistence stores the enum value and then the name.
 */
using System;
using System.ComponentModel;
using SysaVo.WinForms;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Customization;


namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// StyleCategory lists two groups in the order "Filler, Repeater"; the StyleMappingCategory
	/// attributes further down carry 0 on Filler01 and 1 on Repeater01 in that same order.
	/// </summary>
	[StyleCategory( "Filler, Repeater" )]
	[TypeConverter( typeof( FillerStyleTypeConverter ) )]
	[StyleDescription( "Filler" )]
	public struct FillerStyle : IStyle, IPersistable, IComparable
	{
		#region Private members
		/// <summary>
		/// Holds the name exactly as the caller passed it, untrimmed and with its original case. It
		/// is null only in a default-initialized value, until UpdateDefaultStyle runs.
		/// </summary>
		private string m_styleName;
		/// <summary>
		/// Holds a boxed NativeStyle for built-in names and null for custom styles; BuiltIn is just
		/// this null test.
		/// </summary>
		private Enum m_nativeStyle;
		#endregion	
	
		#region Styles creation

        /// <summary>
        /// Filler01 has value 0, which is default(NativeStyle) and the value UpdateDefaultStyle
        /// searches for. Save writes members as numbers and Load casts them back through int, so
        /// inserting or reordering members changes what stored data means.
        /// </summary>
        internal enum NativeStyle
		{
			Filler01,
			Filler02,
            Filler03,
            Filler04,
            Filler05,
            Filler06,
            Filler07,
            Filler08,
            Filler09,
            Filler10,
            Filler11,
            Filler12,
            Filler13,

            Repeater01,
            Repeater02,
            Repeater03,
            Repeater04,
            Repeater05,
            Repeater06,
            Repeater07,
            Repeater08,
            Repeater09,
            Repeater10
		}
		/// <summary>
		/// Keys are lowercase because the constructor looks names up after Trim and
		/// ToLowerInvariant. A new built-in style needs an enum member, an entry here and a static
		/// property.
		/// </summary>
		private static void FillHash()
		{
			s_hash = new System.Collections.Hashtable();
            s_hash["filler01"]  = NativeStyle.Filler01;
            s_hash["filler02"]  = NativeStyle.Filler02;
            s_hash["filler03"] = NativeStyle.Filler03;
            s_hash["filler04"] = NativeStyle.Filler04;
            s_hash["filler05"] = NativeStyle.Filler05;
            s_hash["filler06"] = NativeStyle.Filler06;
            s_hash["filler07"] = NativeStyle.Filler07;
            s_hash["filler08"] = NativeStyle.Filler08;
            s_hash["filler09"] = NativeStyle.Filler09;
            s_hash["filler10"] = NativeStyle.Filler10;
            s_hash["filler11"] = NativeStyle.Filler11;
            s_hash["filler12"] = NativeStyle.Filler12;
            s_hash["filler13"] = NativeStyle.Filler13;

            s_hash["repeater01"] = NativeStyle.Repeater01;
            s_hash["repeater02"] = NativeStyle.Repeater02;
            s_hash["repeater03"] = NativeStyle.Repeater03;
            s_hash["repeater04"] = NativeStyle.Repeater04;
            s_hash["repeater05"] = NativeStyle.Repeater05;
            s_hash["repeater06"] = NativeStyle.Repeater06;
            s_hash["repeater07"] = NativeStyle.Repeater07;
            s_hash["repeater08"] = NativeStyle.Repeater08;
            s_hash["repeater09"] = NativeStyle.Repeater09;
            s_hash["repeater10"] = NativeStyle.Repeater10;            

		}
		
        /// <summary>
        /// Stays null until the public constructor first runs, because the private constructor
        /// never fills it. The Hashtable indexer returns null for a missing key, and that null is
        /// how an unknown name becomes a custom style.
        /// </summary>
        private static System.Collections.Hashtable s_hash = null;
		private static object s_lock = new object();
		#endregion
		#region Constructors
		public FillerStyle( string styleName ) 
		{
			if( styleName == null )
				throw new ArgumentNullException( "styleName" );
			if( styleName.Trim() == string.Empty )
				throw new ArgumentException( "The style name should not be an empty string.", "styleName" );

			m_styleName = styleName;
			// The outer test skips the lock once the table exists; the inner test stops a second
			// thread that also saw null from building the table again.
			if( s_hash == null )
			{
				lock( s_lock ) { if( s_hash == null ) FillHash(); }
			}
			// Example: " FILLER03 " looks up "filler03" and gets Filler03, but m_styleName keeps "
			// FILLER03 ", and Name, equality and hashing all use that stored text.
			m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];
            // With no table entry, ResourceLibrary must resolve the name as a custom style; any
            // exception it throws becomes the inner exception of the ArgumentException.
            if( !BuiltIn )
			{
                try
                {
                    ResourceLibrary.Current.ResolveCustomStyle( this );
                }
                catch( Exception exception )
                {
                    throw new ArgumentException( "The name of the style is not valid.", "styleName", exception );
                }				
			}
		}
		/// <summary>
		/// Used only by the static properties. It sets both fields with no validation, no table
		/// lookup and no custom-style resolution.
		/// </summary>
		private FillerStyle( string styleName, NativeStyle nativeStyle )
		{
			m_styleName = styleName;
			m_nativeStyle = nativeStyle;
		}	
		#endregion
		
		#region Static methods
		/// <summary>
		/// Hands collection to StyleUtils for this type and converts the result to a typed
		/// FillerStyle array.
		/// </summary>
		public static FillerStyle[] GetBuiltInStyles()
		{
			return StyleUtils.GetBuiltInStylesInArray( typeof( FillerStyle ) ).ToArray( typeof( FillerStyle ) ) as FillerStyle[];
		}
		#endregion
		#region BuiltIn styles
        /// <summary>
        /// Every built-in property builds a new value on each read through the private constructor,
        /// carrying the canonical spelling such as "Filler01".
        /// </summary>
        [StyleMappingCategory( 0 )]
        public static FillerStyle Filler01
		{
			get
			{
				return new FillerStyle( "Filler01",  NativeStyle.Filler01 );
			}
		}

        public static FillerStyle Filler02
		{
			get
			{
				return new FillerStyle( "Filler02",  NativeStyle.Filler02 );
			}
		}

        public static FillerStyle Filler03
		{
			get
			{
				return new FillerStyle( "Filler03",  NativeStyle.Filler03 );
			}
		}

        public static FillerStyle Filler04
		{
			get
			{
				return new FillerStyle( "Filler04",  NativeStyle.Filler04 );
			}
		}

        public static FillerStyle Filler05
		{
			get
			{
				return new FillerStyle( "Filler05",  NativeStyle.Filler05 );
			}
		}

        public static FillerStyle Filler06
		{
			get
			{
				return new FillerStyle( "Filler06",  NativeStyle.Filler06 );
			}
		}

        public static FillerStyle Filler07
		{
			get
			{
				return new FillerStyle( "Filler07",  NativeStyle.Filler07 );
			}
		}

        public static FillerStyle Filler08
		{
			get
			{
				return new FillerStyle( "Filler08",  NativeStyle.Filler08 );
			}
		}

        public static FillerStyle Filler09
		{
			get
			{
				return new FillerStyle( "Filler09",  NativeStyle.Filler09 );
			}
		}
        public static FillerStyle Filler10
		{
			get
			{
				return new FillerStyle( "Filler10",  NativeStyle.Filler10 );
			}
		}
        public static FillerStyle Filler11
		{
			get
			{
				return new FillerStyle( "Filler11",  NativeStyle.Filler11 );
			}
		}
        public static FillerStyle Filler12
		{
			get
			{
				return new FillerStyle( "Filler12",  NativeStyle.Filler12 );
			}
		}
        public static FillerStyle Filler13
		{
			get
			{
				return new FillerStyle( "Filler13",  NativeStyle.Filler13 );
			}
		}		
        /// <summary>
        /// The repeater group starts here, and its mapping attribute carries 1 where the filler
        /// group's carries 0.
        /// </summary>
        [StyleMappingCategory( 1 )]
        public static FillerStyle Repeater01
        {
            get
            {
                return new FillerStyle( "Repeater01", NativeStyle.Repeater01 );
            }
        }
        public static FillerStyle Repeater02
        {
            get
            {
                return new FillerStyle( "Repeater02", NativeStyle.Repeater02 );
            }
        }
        public static FillerStyle Repeater03
        {
            get
            {
                return new FillerStyle( "Repeater03", NativeStyle.Repeater03 );
            }
        }
        public static FillerStyle Repeater04
        {
            get
            {
                return new FillerStyle( "Repeater04", NativeStyle.Repeater04 );
            }
        }
        public static FillerStyle Repeater05
        {
            get
            {
                return new FillerStyle( "Repeater05", NativeStyle.Repeater05 );
            }
        }
        public static FillerStyle Repeater06
        {
            get
            {
                return new FillerStyle( "Repeater06", NativeStyle.Repeater06 );
            }
        }
        public static FillerStyle Repeater07
        {
            get
            {
                return new FillerStyle( "Repeater07", NativeStyle.Repeater07 );
            }
        }
        public static FillerStyle Repeater08
        {
            get
            {
                return new FillerStyle( "Repeater08", NativeStyle.Repeater08 );
            }
        }
        public static FillerStyle Repeater09
        {
            get
            {
                return new FillerStyle( "Repeater09", NativeStyle.Repeater09 );
            }
        }
        public static FillerStyle Repeater10
        {
            get
            {
                return new FillerStyle( "Repeater10", NativeStyle.Repeater10 );
            }
        }
		#endregion
		#region Members
		/// <summary>
		/// m_styleName is null as in default(FillerStyle). The throwaway construction runs for its
		/// side effect of filling s_hash. The loop then picks the key whose value equals
		/// default(NativeStyle), so a default value ends up with Name "filler01" and native
		/// Filler01.
		/// </summary>
		private void UpdateDefaultStyle()
		{
			if( m_styleName == null )
			{
				new FillerStyle( "Filler01" );
				m_nativeStyle = NativeStyle.Filler01;
				foreach( System.Collections.DictionaryEntry entry in s_hash )
				{
					if( (NativeStyle)entry.Value == default( NativeStyle ) )
					{
						m_styleName = (string)entry.Key;
						break;
					}
				}					
			}
		}
		/// <summary>
		/// Reading Name can change this struct's fields, because it first runs UpdateDefaultStyle.
		/// </summary>
		public string Name 
		{ 
			get
			{
				UpdateDefaultStyle();
				return m_styleName; 
			}
		}	
		#endregion
		#region IStyle Members
		/// <summary>
		/// After default filling, returns the boxed NativeStyle for built-in styles and null for
		/// custom ones.
		/// </summary>
		Enum IStyle.NativeStyleValue 
		{
			get
			{
				UpdateDefaultStyle();
				return m_nativeStyle;
			}
		}
		/// <summary>
		/// Reads the field directly without UpdateDefaultStyle, so on a default value it reports
		/// false until Name or NativeStyleValue has been read on that same variable.
		/// </summary>
		public bool BuiltIn  { get { return m_nativeStyle != null; } }
		#endregion

		#region equality operators
        /// <summary>
        /// Compares Name with string equality, which is ordinal and case-sensitive, so new
        /// FillerStyle("filler01") != FillerStyle.Filler01 even though both map to the same enum
        /// member.
        /// </summary>
        public static bool operator == ( FillerStyle lhs, FillerStyle rhs ) 
		{ 
			return lhs.Name == rhs.Name;
		}
        public static bool operator != ( FillerStyle lhs, FillerStyle rhs ) { return !( lhs == rhs ); }
		#endregion
		#region IPersistable Members
		/// <summary>
		/// Reads the enum first and then the name, the order Save writes them; hasValue is not
		/// consulted.
		/// </summary>
		void IPersistable.Load( IPersistReader reader )
		{ 
			bool hasValue;
			m_nativeStyle = (NativeStyle)(int)reader.ReadEnum( "NativeStyle",  typeof( NativeStyle ), out hasValue );
			reader.Read( "Name", ref m_styleName );
		}
		/// <summary>
		/// Runs UpdateDefaultStyle first so a default value writes Filler01 with the name
		/// "filler01" instead of a null name.
		/// </summary>
		void IPersistable.Save( IPersistWriter writer )
		{
			UpdateDefaultStyle();
			// The cast unboxes m_nativeStyle, which is non-null only for built-in styles, so a
			// custom style writes Filler01.
			writer.WriteEnum( "NativeStyle", m_nativeStyle == null ? (ulong)NativeStyle.Filler01 : (ulong)(NativeStyle)m_nativeStyle, typeof( NativeStyle ) );
			writer.Write( "Name", m_styleName );
		}
		#endregion
		
		#region Utilities
		/// <summary>
		/// Hashes Name, matching Equals and ==, so equal values share a hash code.
		/// </summary>
		public override int GetHashCode() { return this.Name.GetHashCode(); }
		
		public static explicit operator string( FillerStyle style ) { return style.Name; }
		/// <summary>
		/// Goes through the public constructor, so assigning a string can throw
		/// ArgumentNullException or ArgumentException just like new FillerStyle(name).
		/// </summary>
		public static implicit operator FillerStyle( string styleName ) { return new FillerStyle( styleName );}
		
		/// <summary>
		/// Also accepts a plain string and compares it with Name case-sensitively; any other type,
		/// including null, gives false.
		/// </summary>
		public override bool Equals(object obj)
		{
			if( obj is string )  return this.Name == (string)obj;
			if( obj is FillerStyle )  
				return this.Name == ((FillerStyle)obj).Name;
			return false;
		}
		
		public override string ToString() { return this.Name; }
		#endregion
		#region IComparable Members
		/// <summary>
		/// Two FillerStyle values compare names with the culture-sensitive String.CompareTo. Any
		/// other argument goes to String.CompareTo(object), which returns 1 for null and throws
		/// ArgumentException for a non-string.
		/// </summary>
		int IComparable.CompareTo(object obj)
		{ 
			if( obj is FillerStyle ) 
				return this.Name.CompareTo( ( (FillerStyle)obj ).Name );
			return this.Name.CompareTo( obj ); 
		}		
		#endregion
	}
}
