using System;
using System.Collections;
using System.ComponentModel;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Customization;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Specifies the style of <see cref="Indicators.DigitalCharacter"/>.
	/// </summary>
	[StyleCategory("7-Segments, 14-Segments, Led")]
	[TypeConverter(typeof(DigitalCharacterStyleTypeConverter))]
	[StyleDescription("Digital Character")]
	public struct DigitalCharacterStyle : IStyle, IComparable, IPersistable
	{
		#region NativeStyle

		/// <summary>
		/// The member order fixes each style's numeric value, which Save writes and Load reads
		/// back. Examples: SevenSegments01 = 0, FourteenSegments01 = 7, Led01 = 15. Inserting or
		/// reordering members changes what stored data loads as.
		/// </summary>
		internal enum NativeStyle
		{
			SevenSegments01,
			SevenSegments02,
			SevenSegments03,
			SevenSegments04,
			SevenSegments05,
			SevenSegments06,
			SevenSegments07,

			FourteenSegments01,
			FourteenSegments02,
			FourteenSegments03,
			FourteenSegments04,
			FourteenSegments05,
			FourteenSegments06,
			FourteenSegments07,
			FourteenSegments08,

			Led01,
			Led02,
			Led03,
			Led04,
			Led05,
			Led06,
			Led07,
			Led08
		}

		#endregion

		#region Construction methods

		/// <summary>
		/// This constructor does not have any effect. It is required by the
		/// designer to display intellisense and errors properly and should be not used
		/// for any other purpose.
		/// </summary>
		[Browsable(false)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public DigitalCharacterStyle(string styleName)
		{
			// A null name throws ArgumentNullException. A name that is empty or only whitespace
			// throws ArgumentException.
			if (styleName == null) throw new ArgumentNullException("styleName");
			if (styleName.Trim() == string.Empty) throw new ArgumentException("The style name should not be an empty string.", "styleName");

			// The name is kept as given, untrimmed and with its case. Equality, hashing and
			// comparison all use this stored form.
			m_styleName = styleName;

			// The lock makes sure FillHash runs only once when several threads construct styles
			// for the first time.
			if (s_hash == null)
			{
				lock (s_lock)
				{
					if (s_hash == null) FillHash();
				}
			}

			// The lookup key is trimmed and lowercased, so " Led01 " finds NativeStyle.Led01. An
			// unknown key makes the Hashtable indexer return null, which leaves the style
			// non-built-in.
			m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];
			if (!BuiltIn)
			{
				try
				{
					// Any name that is not built in must be resolvable as a custom style. Whatever
					// this throws is rethrown as ArgumentException, with the original exception as
					// the inner exception.
					ResourceLibrary.Current.ResolveCustomStyle(this);
				}
				catch (Exception e)
				{
					throw new ArgumentException("The name of the style is not valid.", "styleName", e);
				}
			}

		}

		private static void FillHash()
		{
			// The keys are lowercase so that they match the normalised lookup in the public
			// constructor.
			s_hash = new Hashtable();

			s_hash["sevensegments01"] = NativeStyle.SevenSegments01;
			s_hash["sevensegments02"] = NativeStyle.SevenSegments02;
			s_hash["sevensegments03"] = NativeStyle.SevenSegments03;
			s_hash["sevensegments04"] = NativeStyle.SevenSegments04;
			s_hash["sevensegments05"] = NativeStyle.SevenSegments05;
			s_hash["sevensegments06"] = NativeStyle.SevenSegments06;
			s_hash["sevensegments07"] = NativeStyle.SevenSegments07;

			s_hash["fourteensegments01"] = NativeStyle.FourteenSegments01;
			s_hash["fourteensegments02"] = NativeStyle.FourteenSegments02;
			s_hash["fourteensegments03"] = NativeStyle.FourteenSegments03;
			s_hash["fourteensegments04"] = NativeStyle.FourteenSegments04;
			s_hash["fourteensegments05"] = NativeStyle.FourteenSegments05;
			s_hash["fourteensegments06"] = NativeStyle.FourteenSegments06;
			s_hash["fourteensegments07"] = NativeStyle.FourteenSegments07;
			s_hash["fourteensegments08"] = NativeStyle.FourteenSegments08;

			s_hash["led01"] = NativeStyle.Led01;
			s_hash["led02"] = NativeStyle.Led02;
			s_hash["led03"] = NativeStyle.Led03;
			s_hash["led04"] = NativeStyle.Led04;
			s_hash["led05"] = NativeStyle.Led05;
			s_hash["led06"] = NativeStyle.Led06;
			s_hash["led07"] = NativeStyle.Led07;
			s_hash["led08"] = NativeStyle.Led08;
		}

		/// <summary>
		/// Used by the predefined style properties. It skips validation, the table lookup and
		/// custom-style resolution.
		/// </summary>
		private DigitalCharacterStyle(string styleName, NativeStyle nativeStyle)
		{
			m_styleName = styleName; m_nativeStyle = nativeStyle;
		}

		/// <summary>
		/// Retrieves an array of all predefined digital character styles.
		/// </summary>
		/// <returns>An array of <see cref="DigitalCharacterStyle"/> objects.</returns>
		public static DigitalCharacterStyle[] GetBuiltInStyles()
		{
			ArrayList builtInStyles = StyleUtils.GetBuiltInStylesInArray(typeof(DigitalCharacterStyle));
			return (DigitalCharacterStyle[])builtInStyles.ToArray(typeof(DigitalCharacterStyle));
		}

		#endregion

		#region Predefined styles

		/// <summary>
		/// Specifies the "SevenSegments01" built-in style.
		/// </summary>
		[StyleMappingCategory(0)]
		public static DigitalCharacterStyle SevenSegments01
		{ get { return new DigitalCharacterStyle("SevenSegments01", NativeStyle.SevenSegments01); } }

		/// <summary>
		/// Specifies the "SevenSegments02" built-in style.
		/// </summary>
		public static DigitalCharacterStyle SevenSegments02
		{ get { return new DigitalCharacterStyle("SevenSegments02", NativeStyle.SevenSegments02); } }

		/// <summary>
		/// Specifies the "SevenSegments03" built-in style.
		/// </summary>
		public static DigitalCharacterStyle SevenSegments03
		{ get { return new DigitalCharacterStyle("SevenSegments03", NativeStyle.SevenSegments03); } }

		/// <summary>
		/// Specifies the "SevenSegments04" built-in style.
		/// </summary>
		public static DigitalCharacterStyle SevenSegments04
		{ get { return new DigitalCharacterStyle("SevenSegments04", NativeStyle.SevenSegments04); } }

		/// <summary>
		/// Specifies the "SevenSegments05" built-in style.
		/// </summary>
		public static DigitalCharacterStyle SevenSegments05
		{ get { return new DigitalCharacterStyle("SevenSegments05", NativeStyle.SevenSegments05); } }

		/// <summary>
		/// Specifies the "SevenSegments06" built-in style.
		/// </summary>
		public static DigitalCharacterStyle SevenSegments06
		{ get { return new DigitalCharacterStyle("SevenSegments06", NativeStyle.SevenSegments06); } }

		/// <summary>
		/// Specifies the "SevenSegments07" built-in style.
		/// </summary>
		public static DigitalCharacterStyle SevenSegments07
		{ get { return new DigitalCharacterStyle("SevenSegments07", NativeStyle.SevenSegments07); } }

		/// <summary>
		/// Specifies the "FourteenSegments01" built-in style.
		/// </summary>
		[StyleMappingCategory(1)]
		public static DigitalCharacterStyle FourteenSegments01
		{ get { return new DigitalCharacterStyle("FourteenSegments01", NativeStyle.FourteenSegments01); } }

		/// <summary>
		/// Specifies the "FourteenSegments02" built-in style.
		/// </summary>
		public static DigitalCharacterStyle FourteenSegments02
		{ get { return new DigitalCharacterStyle("FourteenSegments02", NativeStyle.FourteenSegments02); } }

		/// <summary>
		/// Specifies the "FourteenSegments03" built-in style.
		/// </summary>
		public static DigitalCharacterStyle FourteenSegments03
		{ get { return new DigitalCharacterStyle("FourteenSegments03", NativeStyle.FourteenSegments03); } }

		/// <summary>
		/// Specifies the "FourteenSegments04" built-in style.
		/// </summary>
		public static DigitalCharacterStyle FourteenSegments04
		{ get { return new DigitalCharacterStyle("FourteenSegments04", NativeStyle.FourteenSegments04); } }

		/// <summary>
		/// Specifies the "FourteenSegments05" built-in style.
		/// </summary>
		public static DigitalCharacterStyle FourteenSegments05
		{ get { return new DigitalCharacterStyle("FourteenSegments05", NativeStyle.FourteenSegments05); } }

		/// <summary>
		/// Specifies the "FourteenSegments06" built-in style.
		/// </summary>
		public static DigitalCharacterStyle FourteenSegments06
		{ get { return new DigitalCharacterStyle("FourteenSegments06", NativeStyle.FourteenSegments06); } }

		/// <summary>
		/// Specifies the "FourteenSegments07" built-in style.
		/// </summary>
		public static DigitalCharacterStyle FourteenSegments07
		{ get { return new DigitalCharacterStyle("FourteenSegments07", NativeStyle.FourteenSegments07); } }

		/// <summary>
		/// Specifies the "FourteenSegments08" built-in style.
		/// </summary>
		public static DigitalCharacterStyle FourteenSegments08
		{ get { return new DigitalCharacterStyle("FourteenSegments08", NativeStyle.FourteenSegments08); } }

		/// <summary>
		/// Specifies the "Led01" built-in style.
		/// </summary>
		[StyleMappingCategory(2)]
		public static DigitalCharacterStyle Led01
		{ get { return new DigitalCharacterStyle("Led01", NativeStyle.Led01); } }

		/// <summary>
		/// Specifies the "Led02" built-in style.
		/// </summary>
		public static DigitalCharacterStyle Led02
		{ get { return new DigitalCharacterStyle("Led02", NativeStyle.Led02); } }

		/// <summary>
		/// Specifies the "Led03" built-in style.
		/// </summary>
		public static DigitalCharacterStyle Led03
		{ get { return new DigitalCharacterStyle("Led03", NativeStyle.Led03); } }

		/// <summary>
		/// Specifies the "Led04" built-in style.
		/// </summary>
		public static DigitalCharacterStyle Led04
		{ get { return new DigitalCharacterStyle("Led04", NativeStyle.Led04); } }

		/// <summary>
		/// Specifies the "Led05" built-in style.
		/// </summary>
		public static DigitalCharacterStyle Led05
		{ get { return new DigitalCharacterStyle("Led05", NativeStyle.Led05); } }

		/// <summary>
		/// Specifies the "Led06" built-in style.
		/// </summary>
		public static DigitalCharacterStyle Led06
		{ get { return new DigitalCharacterStyle("Led06", NativeStyle.Led06); } }

		/// <summary>
		/// Specifies the "Led07" built-in style.
		/// </summary>
		public static DigitalCharacterStyle Led07
		{ get { return new DigitalCharacterStyle("Led07", NativeStyle.Led07); } }

		/// <summary>
		/// Specifies the "Led08" built-in style.
		/// </summary>
		public static DigitalCharacterStyle Led08
		{ get { return new DigitalCharacterStyle("Led08", NativeStyle.Led08); } }

		#endregion

		#region Fields

		/// <summary>
		/// This maps lowercase style names to NativeStyle values. It stays null until the public
		/// constructor first runs.
		/// </summary>
		private static Hashtable s_hash = null;
		private static object s_lock = new Object();
		private string m_styleName;
		/// <summary>
		/// This holds a boxed NativeStyle for built-in styles and null for custom styles. BuiltIn
		/// depends on that null.
		/// </summary>
		private Enum m_nativeStyle;

		#endregion

		#region Default style

		private void UpdateDefaultStyle() //this method is required since struct cannot have parameterless constructor:
		{
			// A default-initialised instance has a null name. It is filled in on the first read of
			// Name or NativeStyleValue.
			if (m_styleName == null)
			{
				new DigitalCharacterStyle("SevenSegments01"); //just to fill the map and to make sure the standard constructor is initialized:
				m_nativeStyle = NativeStyle.SevenSegments01;
				// The name comes from the table key, so a defaulted instance is named
				// "sevensegments01", in lowercase.
				foreach (DictionaryEntry kv in s_hash) if ((NativeStyle)kv.Value == NativeStyle.SevenSegments01) { m_styleName = (string)kv.Key; break; }
			}
		}

		#endregion

		#region Properties

		/// <summary>
		/// Specifies the name of the style.
		/// </summary>
		public string Name { get { UpdateDefaultStyle(); return m_styleName; } }

		/// <summary>
		/// Returns null for a custom style.
		/// </summary>
		Enum IStyle.NativeStyleValue { get { UpdateDefaultStyle(); return m_nativeStyle; } }

		/// <summary>
		/// Specifies whether the style is built-in.
		/// </summary>
		public bool BuiltIn { get { return m_nativeStyle != null; } }

		#endregion

		#region Overloaded operators

		/// <summary>
		/// Provides the comparison between the two digital character styles.
		/// </summary>
		/// <param name="lhs">The first operand.</param>
		/// <param name="rhs">The second operand.</param>
		/// <returns>True if the operands are equal or false if they are not.</returns>
		public static bool operator == (DigitalCharacterStyle lhs, DigitalCharacterStyle rhs)
		{ return lhs.Name == rhs.Name; }

		/// <summary>
		/// Provides the comparison between the two digital character styles.
		/// </summary>
		/// <param name="lhs">The first operand.</param>
		/// <param name="rhs">The second operand.</param>
		/// <returns>True if the operands are not equal or false if they are equal.</returns>
		public static bool operator != (DigitalCharacterStyle lhs, DigitalCharacterStyle rhs)
		{ return !(lhs == rhs); }

		#endregion

		#region IPersistable Members

		void IPersistable.Load(SysaVo.WinForms.Internal.IPersistReader reader)
		{
			// The keys "NativeStyle" and "Name" must match those written by Save.
			bool ok; m_nativeStyle = (NativeStyle)reader.ReadEnum("NativeStyle", typeof(NativeStyle), out ok);
			reader.Read("Name", ref m_styleName);
		}
		void IPersistable.Save(SysaVo.WinForms.Internal.IPersistWriter writer)
		{
			// The enum is stored by its numeric value, so the NativeStyle member order is part of
			// the saved format. A custom style has no native style and writes SevenSegments01.
			UpdateDefaultStyle();
			writer.WriteEnum("NativeStyle", m_nativeStyle == null ? (ulong)NativeStyle.SevenSegments01 : (ulong)(NativeStyle)m_nativeStyle, typeof(NativeStyle));
			writer.Write("Name", m_styleName);
		}

		#endregion

		#region Overrides

		/// <summary>
		/// Serves as a hash function for a particular type.
		/// </summary>
		/// <returns>A hash code for the current object.</returns>
		public override int GetHashCode() { return this.Name.GetHashCode(); }

		/// <summary>
		/// Provides the conversion between the digital character style and the string.
		/// </summary>
		/// <param name="style">Style to convert.</param>
		public static explicit operator string(DigitalCharacterStyle style) { return style.Name; }

		/// <summary>
		/// Provides the conversion between the string and the digital character style.
		/// </summary>
		/// <param name="styleName"></param>
		public static implicit operator DigitalCharacterStyle(string styleName) { return new DigitalCharacterStyle(styleName); }

		/// <summary>
		/// Determines whether the specified Object is equal to the current Object.
		/// </summary>
		/// <param name="obj">An object to compare.</param>
		/// <returns>True if the specified Object is equal to the current Object; otherwise, false.</returns>
		public override bool Equals(object obj)
		{
			// A plain string compares equal when it matches Name exactly. No trimming or case
			// folding is applied.
			if (obj is string) return this.Name == (string)obj;
			if (obj is DigitalCharacterStyle) return this.Name == ((DigitalCharacterStyle)obj).Name;
			return false;
		}

		/// <summary>
		/// Converts the style to its string equivalent.
		/// </summary>
		/// <returns>String representation of the style.</returns>
		public override string ToString() { return this.Name; }

		int IComparable.CompareTo(object obj)
		{
			// Any other object goes to String.CompareTo(object). That returns 1 for null and
			// throws ArgumentException for a non-string.
			return obj is DigitalCharacterStyle ? this.Name.CompareTo(((DigitalCharacterStyle)obj).Name) : this.Name.CompareTo(obj);
		}

		#endregion
	}
}
