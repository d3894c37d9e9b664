/*
 * Wraps a needle style name in a value type. A name found in the built-in table, ignoring case and
 * outer spaces, maps to one of the thin or thick NativeStyle members. Any other name must be
 * resolved by ResourceLibrary.Current as a custom style, or the constructor throws
 * ArgumentException. A static Hashtable, filled once under a lock on first construction, serves
 * every instance. The static properties skip that path and build built-in values directly, while a
 * default-initialized value turns itself into Needle01 when Name or NativeStyleValue is first
 * read. Comparison, hashing and text conversion all go through Name, and persistence writes the
 * enum value and then the name.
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
	/// StyleCategory names two groups, "Thin, Thick"; the StyleMappingCategory attributes mark
	/// Needle01 with 0 and ThickNeedle01 with 1 in that order.
	/// </summary>
	[StyleCategory( "Thin, Thick" )]
	[TypeConverter( typeof( NeedleStyleTypeConverter ) )]
	[StyleDescription( "Needle" )]
	public struct NeedleStyle : IStyle, IPersistable, IComparable
	{
		#region Private members
		/// <summary>
		/// Holds the caller's text unchanged, including case and spaces, or null in a
		/// default-initialized value before UpdateDefaultStyle fills it.
		/// </summary>
		private string m_styleName;
		/// <summary>
		/// Holds the boxed NativeStyle for a built-in name, or null for a custom style; BuiltIn
		/// tests only this field.
		/// </summary>
		private Enum m_nativeStyle;
		#endregion	
	
		#region Styles creation

        /// <summary>
        /// Lists 20 thin members followed by 12 thick ones, and Needle01 is 0, the
        /// default(NativeStyle) that UpdateDefaultStyle matches. Persistence stores these as
        /// numbers, so the member order is part of the saved format.
        /// </summary>
        internal enum NativeStyle
		{
			Needle01,
			Needle02,
			Needle03,
			Needle04,
			Needle05,
			Needle06,
			Needle07,
			Needle08,
			Needle09,
			Needle10,
			Needle11,
			Needle12,
			Needle13,
			Needle14,
			Needle15,
			Needle16,
			Needle17,
			Needle18,
			Needle19,
			Needle20,
			ThickNeedle01,
			ThickNeedle02,
			ThickNeedle03,
			ThickNeedle04,
			ThickNeedle05,
			ThickNeedle06,
			ThickNeedle07,
			ThickNeedle08,
			ThickNeedle09,
			ThickNeedle10,
			ThickNeedle11,
			ThickNeedle12
		}
		/// <summary>
		/// Every key must be the lowercase form of the name, since lookup applies Trim and
		/// ToLowerInvariant before indexing. Adding a needle means adding an enum member, a key
		/// here and a static property.
		/// </summary>
		private static void FillHash()
		{
			s_hash = new System.Collections.Hashtable();
			s_hash["needle01"]  = NativeStyle.Needle01;
			s_hash["needle02"]  = NativeStyle.Needle02;
			s_hash["needle03"] = NativeStyle.Needle03;
			s_hash["needle04"] = NativeStyle.Needle04;
			s_hash["needle05"] = NativeStyle.Needle05;
			s_hash["needle06"] = NativeStyle.Needle06;
			s_hash["needle07"] = NativeStyle.Needle07;
			s_hash["needle08"] = NativeStyle.Needle08;
			s_hash["needle09"] = NativeStyle.Needle09;
			s_hash["needle10"] = NativeStyle.Needle10;
			s_hash["needle11"] = NativeStyle.Needle11;
			s_hash["needle12"] = NativeStyle.Needle12;
			s_hash["needle13"] = NativeStyle.Needle13;
			s_hash["needle14"] = NativeStyle.Needle14;
			s_hash["needle15"] = NativeStyle.Needle15;
			s_hash["needle16"] = NativeStyle.Needle16;
			s_hash["needle17"] = NativeStyle.Needle17;
			s_hash["needle18"] = NativeStyle.Needle18;
			s_hash["needle19"] = NativeStyle.Needle19;
            s_hash["needle20"] = NativeStyle.Needle20;
            s_hash["thickneedle01"] = NativeStyle.ThickNeedle01;
            s_hash["thickneedle02"] = NativeStyle.ThickNeedle02;
            s_hash["thickneedle03"] = NativeStyle.ThickNeedle03;
            s_hash["thickneedle04"] = NativeStyle.ThickNeedle04;
            s_hash["thickneedle05"] = NativeStyle.ThickNeedle05;
            s_hash["thickneedle06"] = NativeStyle.ThickNeedle06;
            s_hash["thickneedle07"] = NativeStyle.ThickNeedle07;
            s_hash["thickneedle08"] = NativeStyle.ThickNeedle08;
            s_hash["thickneedle09"] = NativeStyle.ThickNeedle09;
            s_hash["thickneedle10"] = NativeStyle.ThickNeedle10;
            s_hash["thickneedle11"] = NativeStyle.ThickNeedle11;
            s_hash["thickneedle12"] = NativeStyle.ThickNeedle12;


		}
		
        /// <summary>
        /// Stays null until the public constructor first runs, because the private constructor
        /// never touches it. A missing key reads back as null from the Hashtable, which marks the
        /// name as custom.
        /// </summary>
        private static System.Collections.Hashtable s_hash = null;
		private static object s_lock = new object();
		#endregion
		#region Constructors
		public NeedleStyle( string styleName ) 
		{
			if( styleName == null )
				throw new ArgumentNullException( "styleName" );
			if( styleName.Trim() == string.Empty )
				throw new ArgumentException( "The style name should not be an empty string.", "styleName" );

			m_styleName = styleName;
			// The first check avoids taking the lock on every construction; the check inside the
			// lock lets only one thread run FillHash.
			if( s_hash == null )
			{
				lock( s_lock ) { if( s_hash == null ) FillHash(); }
			}
			// Example: " ThickNeedle02" is trimmed and lowered to "thickneedle02" and yields
			// ThickNeedle02. The stored name keeps its leading space, though, and that stored text
			// is what equality and hashing see.
			m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];
            // A name missing from the table is passed to ResourceLibrary as a custom style;
            // whatever it throws is wrapped as the inner exception of an ArgumentException on
            // styleName.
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
		/// Serves the static properties only: it assigns both fields directly and never validates,
		/// consults s_hash or resolves custom styles.
		/// </summary>
		private NeedleStyle( string styleName, NativeStyle nativeStyle )
		{
			m_styleName = styleName;
			m_nativeStyle = nativeStyle;
		}	
		#endregion
		
		#region Static methods
		/// <summary>
		/// Lets StyleUtils gather the built-in styles of this type, then converts them to a
		/// NeedleStyle array.
		/// </summary>
		public static NeedleStyle[] GetBuiltInStyles()
		{
			return StyleUtils.GetBuiltInStylesInArray( typeof( NeedleStyle ) ).ToArray( typeof( NeedleStyle ) ) as NeedleStyle[];
		}
		#endregion
		#region BuiltIn styles
        /// <summary>
        /// Each property builds a new value on every read, with its canonical spelling such as
        /// "Needle01", through the private constructor.
        /// </summary>
        [StyleMappingCategory( 0 )]
        public static NeedleStyle Needle01
		{
			get
			{
				return new NeedleStyle( "Needle01",  NativeStyle.Needle01 );
			}
		}

        public static NeedleStyle Needle02
		{
			get
			{
				return new NeedleStyle( "Needle02",  NativeStyle.Needle02 );
			}
		}

        public static NeedleStyle Needle03
		{
			get
			{
				return new NeedleStyle( "Needle03",  NativeStyle.Needle03 );
			}
		}

        public static NeedleStyle Needle04
		{
			get
			{
				return new NeedleStyle( "Needle04",  NativeStyle.Needle04 );
			}
		}

        public static NeedleStyle Needle05
		{
			get
			{
				return new NeedleStyle( "Needle05",  NativeStyle.Needle05 );
			}
		}

        public static NeedleStyle Needle06
		{
			get
			{
				return new NeedleStyle( "Needle06",  NativeStyle.Needle06 );
			}
		}

        public static NeedleStyle Needle07
		{
			get
			{
				return new NeedleStyle( "Needle07",  NativeStyle.Needle07 );
			}
		}

        public static NeedleStyle Needle08
		{
			get
			{
				return new NeedleStyle( "Needle08",  NativeStyle.Needle08 );
			}
		}

        public static NeedleStyle Needle09
		{
			get
			{
				return new NeedleStyle( "Needle09",  NativeStyle.Needle09 );
			}
		}
        public static NeedleStyle Needle10
		{
			get
			{
				return new NeedleStyle( "Needle10",  NativeStyle.Needle10 );
			}
		}
        public static NeedleStyle Needle11
		{
			get
			{
				return new NeedleStyle( "Needle11",  NativeStyle.Needle11 );
			}
		}
        public static NeedleStyle Needle12
		{
			get
			{
				return new NeedleStyle( "Needle12",  NativeStyle.Needle12 );
			}
		}
        public static NeedleStyle Needle13
		{
			get
			{
				return new NeedleStyle( "Needle13",  NativeStyle.Needle13 );
			}
		}
        public static NeedleStyle Needle14
        {
            get
            {
                return new NeedleStyle( "Needle14", NativeStyle.Needle14 );
            }
        }
		public static NeedleStyle Needle15
		{
			get
			{
				return new NeedleStyle( "Needle15",  NativeStyle.Needle15 );
			}
		}
		public static NeedleStyle Needle16
		{
			get
			{
				return new NeedleStyle( "Needle16",  NativeStyle.Needle16 );
			}
		}
		public static NeedleStyle Needle17
		{
			get
			{
				return new NeedleStyle( "Needle17",  NativeStyle.Needle17 );
			}
		}
		public static NeedleStyle Needle18
		{
			get
			{
				return new NeedleStyle( "Needle18",  NativeStyle.Needle18 );
			}
		}
		public static NeedleStyle Needle19
		{
			get
			{
				return new NeedleStyle( "Needle19",  NativeStyle.Needle19 );
			}
		}
		public static NeedleStyle Needle20
		{
			get
			{
				return new NeedleStyle( "Needle20",  NativeStyle.Needle20 );
			}
		}
        /// <summary>
        /// The thick group starts here; its mapping attribute is 1, following the thin group's 0.
        /// </summary>
        [StyleMappingCategory( 1 )]
        public static NeedleStyle ThickNeedle01
        {
            get
            {
                return new NeedleStyle( "ThickNeedle01", NativeStyle.ThickNeedle01 );
            }
        }
        public static NeedleStyle ThickNeedle02
        {
            get
            {
                return new NeedleStyle( "ThickNeedle02", NativeStyle.ThickNeedle02 );
            }
        }
        public static NeedleStyle ThickNeedle03
        {
            get
            {
                return new NeedleStyle( "ThickNeedle03", NativeStyle.ThickNeedle03 );
            }
        }
        public static NeedleStyle ThickNeedle04
        {
            get
            {
                return new NeedleStyle( "ThickNeedle04", NativeStyle.ThickNeedle04 );
            }
        }
        public static NeedleStyle ThickNeedle05
        {
            get
            {
                return new NeedleStyle( "ThickNeedle05", NativeStyle.ThickNeedle05 );
            }
        }
        public static NeedleStyle ThickNeedle06
        {
            get
            {
                return new NeedleStyle( "ThickNeedle06", NativeStyle.ThickNeedle06 );
            }
        }
        public static NeedleStyle ThickNeedle07
        {
            get
            {
                return new NeedleStyle( "ThickNeedle07", NativeStyle.ThickNeedle07 );
            }
        }
        public static NeedleStyle ThickNeedle08
        {
            get
            {
                return new NeedleStyle( "ThickNeedle08", NativeStyle.ThickNeedle08 );
            }
        }
        public static NeedleStyle ThickNeedle09
        {
            get
            {
                return new NeedleStyle( "ThickNeedle09", NativeStyle.ThickNeedle09 );
            }
        }
        public static NeedleStyle ThickNeedle10
        {
            get
            {
                return new NeedleStyle( "ThickNeedle10", NativeStyle.ThickNeedle10 );
            }
        }
        public static NeedleStyle ThickNeedle11
        {
            get
            {
                return new NeedleStyle( "ThickNeedle11", NativeStyle.ThickNeedle11 );
            }
        }
        public static NeedleStyle ThickNeedle12
        {
            get
            {
                return new NeedleStyle( "ThickNeedle12", NativeStyle.ThickNeedle12 );
            }
        }
		#endregion
		#region Members
		/// <summary>
		/// Runs only when m_styleName is null, as in default(NeedleStyle). Constructing Needle01
		/// and discarding it ensures s_hash is built. The loop then takes the key mapped to
		/// default(NativeStyle), so the value becomes Needle01 named "needle01".
		/// </summary>
		private void UpdateDefaultStyle()
		{
			if( m_styleName == null )
			{
				new NeedleStyle( "Needle01" );
				m_nativeStyle = NativeStyle.Needle01;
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
		/// Calls UpdateDefaultStyle before returning, so reading Name may write to this struct's
		/// fields.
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
		/// Fills defaults first, then yields the boxed enum for a built-in style or null for a
		/// custom one.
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
		/// Does not call UpdateDefaultStyle, so a default value reports false here until Name or
		/// NativeStyleValue has run on the same variable.
		/// </summary>
		public bool BuiltIn  { get { return m_nativeStyle != null; } }
		#endregion

		#region equality operators
        /// <summary>
        /// Uses ordinal, case-sensitive string equality on Name, so "needle05" and
        /// NeedleStyle.Needle05 compare unequal even though both map to the same enum member.
        /// </summary>
        public static bool operator == ( NeedleStyle lhs, NeedleStyle rhs ) 
		{ 
			return lhs.Name == rhs.Name;
		}
        public static bool operator != ( NeedleStyle lhs, NeedleStyle rhs ) { return !( lhs == rhs ); }
		#endregion
		#region IPersistable Members
		/// <summary>
		/// Reads NativeStyle and then Name, mirroring Save; the hasValue result is ignored and the
		/// enum is cast through int.
		/// </summary>
		void IPersistable.Load( IPersistReader reader )
		{ 
			bool hasValue;
			m_nativeStyle = (NativeStyle)(int)reader.ReadEnum( "NativeStyle",  typeof( NativeStyle ), out hasValue );
			reader.Read( "Name", ref m_styleName );
		}
		/// <summary>
		/// Runs UpdateDefaultStyle before writing so a default value stores Needle01 with the name
		/// "needle01" rather than a null name.
		/// </summary>
		void IPersistable.Save( IPersistWriter writer )
		{
			// Only built-in styles have a non-null m_nativeStyle; a custom style writes Needle01.
			UpdateDefaultStyle();
			writer.WriteEnum( "NativeStyle", m_nativeStyle == null ? (ulong)NativeStyle.Needle01 : (ulong)(NativeStyle)m_nativeStyle, typeof( NativeStyle ) );
			writer.Write( "Name", m_styleName );
		}
		#endregion
		
		#region Utilities
		/// <summary>
		/// Derived from Name, as Equals and == are, so equal values hash alike.
		/// </summary>
		public override int GetHashCode() { return this.Name.GetHashCode(); }
		
		public static explicit operator string( NeedleStyle style ) { return style.Name; }
		/// <summary>
		/// A string becomes a NeedleStyle through the public constructor, so this conversion throws
		/// on null, blank or unresolvable names.
		/// </summary>
		public static implicit operator NeedleStyle( string styleName ) { return new NeedleStyle( styleName );}
		
		/// <summary>
		/// A string argument is compared with Name case-sensitively, a NeedleStyle by its Name;
		/// anything else, null included, returns false.
		/// </summary>
		public override bool Equals(object obj)
		{
			if( obj is string )  return this.Name == (string)obj;
			if( obj is NeedleStyle )  
				return this.Name == ((NeedleStyle)obj).Name;
			return false;
		}
		
		public override string ToString() { return this.Name; }
		#endregion
		#region IComparable Members
		/// <summary>
		/// Another NeedleStyle is ordered by culture-sensitive String.CompareTo on names. Other
		/// arguments go to String.CompareTo(object), which returns 1 for null and throws
		/// ArgumentException for non-strings.
		/// </summary>
		int IComparable.CompareTo(object obj)
		{ 
			if( obj is NeedleStyle ) 
				return this.Name.CompareTo( ( (NeedleStyle)obj ).Name );
			return this.Name.CompareTo( obj ); 
		}		
		#endregion
	}
}
