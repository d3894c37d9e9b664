/*
 * Represents a gauge marker style as a value type holding a name and, for built-in names, a boxed
 * enum value found through a lazily built, lower-case lookup table. An unknown name leaves the
 * enum null and must be resolved by ResourceLibrary.Current, or construction fails. A
 * default-initialized value becomes Marker01 when first read. Comparison, hashing and string
 * conversion all use the name.
 */
using System;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Customization;
using System.ComponentModel;
using System.Collections;
using DravoTec.WinForms.Gauge;

namespace DravoTec.WinForms.Gauge
{
	[StyleDescription("Marker")]
	[TypeConverter(typeof(MarkerStyleTypeConverter))]
	public struct MarkerStyle : IStyle, IComparable, IPersistable
	{
		/// <summary>
		/// Caller's name, untrimmed; null only in a default-initialized struct.
		/// </summary>
		string m_styleName;
		/// <summary>
		/// Boxed NativeStyle for built-in names, null for custom ones.
		/// </summary>
		Enum m_nativeStyle;

		#region Unresolved style cache
		/// <summary>
		/// A new member also needs a lower-case key in FillHash and a static property, or its name
		/// resolves as custom.
		/// </summary>
		internal enum NativeStyle
		{
			Marker01,
			Marker02,
			Marker03,
			Marker04,
			Marker05,
			Marker06,
			Marker07,
			Marker08,
			Marker09,
			Marker10,
			Marker11
		}

		/// <summary>
		/// Lower-case name table shared by all instances, built on first constructor use under
		/// s_lock.
		/// </summary>
		static Hashtable s_hash = null;
		static object s_lock = new Object();

		static void FillHash()
		{
			s_hash = new Hashtable();
	
			s_hash["marker01"] = NativeStyle.Marker01;
			s_hash["marker02"] = NativeStyle.Marker02;
			s_hash["marker03"] = NativeStyle.Marker03;
			s_hash["marker04"] = NativeStyle.Marker04;
			s_hash["marker05"] = NativeStyle.Marker05;
			s_hash["marker06"] = NativeStyle.Marker06;
			s_hash["marker07"] = NativeStyle.Marker07;
			s_hash["marker08"] = NativeStyle.Marker08;
			s_hash["marker09"] = NativeStyle.Marker09;
			s_hash["marker10"] = NativeStyle.Marker10;
			s_hash["marker11"] = NativeStyle.Marker11;
		}
		#endregion
		#region Public interface

		/// <summary>
		/// Trims and lower-cases the name only for the lookup, so "Marker03" and " marker03" both
		/// map to NativeStyle.Marker03 while each keeps its own stored name.
		/// </summary>
		public MarkerStyle(string styleName)
		{
			if (styleName == null)
				throw new ArgumentNullException("styleName");

			if (styleName.Trim() == string.Empty)
				throw new ArgumentException("The style name should not be an empty string.", "styleName");

			m_styleName = styleName;

			if (s_hash == null)
			{
				lock (s_lock)
				{
					if (s_hash == null)
					{
						FillHash();
					}
				}
			}
		
			// An unmatched key yields null, which makes BuiltIn false and leads to custom
			// resolution.
			m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];

			if (!BuiltIn)
			{
				try
				{
					// Any failure here becomes an ArgumentException that wraps the original.
					ResourceLibrary.Current.ResolveCustomStyle(this);
				}
				catch (Exception e)
				{
					throw new ArgumentException("The name of the style is not valid.", "styleName", e);
				}
			}
		}

		/// <summary>
		/// Skips every check; only the static properties call it, with matching name and enum.
		/// </summary>
		MarkerStyle(string styleName, NativeStyle nativeStyle)
		{
			m_styleName = styleName;
			m_nativeStyle = nativeStyle;
		}

		public static MarkerStyle[] GetBuiltInStyles()
		{
			return (MarkerStyle[]) StyleUtils.GetBuiltInStylesInArray(typeof(MarkerStyle)).ToArray(typeof(MarkerStyle));
		}

		public static MarkerStyle Marker01
		{
			get { return new MarkerStyle("Marker01", NativeStyle.Marker01); }
		}

		public static MarkerStyle Marker02
		{
			get { return new MarkerStyle("Marker02", NativeStyle.Marker02); }
		}

		public static MarkerStyle Marker03
		{
			get { return new MarkerStyle("Marker03", NativeStyle.Marker03); }
		}

		public static MarkerStyle Marker04
		{
			get { return new MarkerStyle("Marker04", NativeStyle.Marker04); }
		}

		public static MarkerStyle Marker05
		{
			get { return new MarkerStyle("Marker05", NativeStyle.Marker05); }
		}

		public static MarkerStyle Marker06
		{
			get { return new MarkerStyle("Marker06", NativeStyle.Marker06); }
		}

		public static MarkerStyle Marker07
		{
			get { return new MarkerStyle("Marker07", NativeStyle.Marker07); }
		}

		public static MarkerStyle Marker08
		{
			get { return new MarkerStyle("Marker08", NativeStyle.Marker08); }
		}

		public static MarkerStyle Marker09
		{
			get { return new MarkerStyle("Marker09", NativeStyle.Marker09); }
		}

		public static MarkerStyle Marker10
		{
			get { return new MarkerStyle("Marker10", NativeStyle.Marker10); }
		}

		public static MarkerStyle Marker11
		{
			get { return new MarkerStyle("Marker11", NativeStyle.Marker11); }
		}
		#endregion

		#region Implementation

		/// <summary>
		/// For a null name, sets Marker01 and takes its name from the table key, giving the
		/// lower-case "marker01".
		/// </summary>
		void UpdateDefaultStyle()
		{
			if (m_styleName == null)
			{
				// Invoking the constructor just to force s_hash being initialized.
				new MarkerStyle("Marker01");
				m_nativeStyle = NativeStyle.Marker01;

				foreach (DictionaryEntry entry in s_hash)
				{
					if ((NativeStyle) entry.Value == NativeStyle.Marker01)
					{
						m_styleName = (string) entry.Key;
						break;
					}
				}
			}
		}
		
		public string Name
		{
			get
			{
				this.UpdateDefaultStyle();
				return m_styleName;
			}
		}

		Enum IStyle.NativeStyleValue
		{
			get
			{
				this.UpdateDefaultStyle();
				return m_nativeStyle;
			}
		}
		
		public bool BuiltIn
		{
			get { return m_nativeStyle != null; }
		}

		/// <summary>
		/// Case-sensitive name comparison, so a default value named "marker01" is not equal to
		/// Marker01, which is named "Marker01".
		/// </summary>
		public static bool operator ==(MarkerStyle lhs, MarkerStyle rhs)
		{
			return lhs.Name == rhs.Name;
		}

		public static bool operator !=(MarkerStyle lhs, MarkerStyle rhs)
		{
			return !(lhs == rhs);
		}
		#endregion

		#region IPersistable Members

		/// <summary>
		/// After loading, the enum is always non-null, so BuiltIn reads true.
		/// </summary>
		void IPersistable.Load(IPersistReader reader)
		{
			bool hasDefaultValue;
			m_nativeStyle = (NativeStyle) reader.ReadEnum("NativeStyle", typeof(NativeStyle), out hasDefaultValue);
			reader.Read("Name", ref m_styleName);
		}

		void IPersistable.Save(IPersistWriter writer)
		{
			// Only a built-in style has a non-null m_nativeStyle; a custom style writes Marker01.
			UpdateDefaultStyle();
			writer.WriteEnum("NativeStyle", m_nativeStyle == null ? (ulong) NativeStyle.Marker01 : (ulong) ((NativeStyle)m_nativeStyle), typeof(NativeStyle));
			writer.Write("Name", m_styleName);
		}
		#endregion



		#region object overrided methods

		public override int GetHashCode()
		{
			return this.Name.GetHashCode();
		}


		public static explicit operator string(MarkerStyle style)
		{
			return style.Name;
		}

		/// <summary>
		/// Throws for null, empty or unresolvable names, through the public constructor.
		/// </summary>
		public static implicit operator MarkerStyle(string styleName)
		{
			return new MarkerStyle(styleName);
		}

		public override bool Equals(object obj)
		{
			if (obj is string)
				return this.Name == (string)obj;
			else if (obj is MarkerStyle)
				return this.Name == ((MarkerStyle)obj).Name;
			return false;
		}

		public override string ToString()
		{
			return this.Name;
		}

		#endregion

		#region IComparable implemmentation

		/// <summary>
		/// For non-style arguments, String.CompareTo(object) throws ArgumentException unless the
		/// argument is a string or null.
		/// </summary>
		int IComparable.CompareTo(object obj)
		{
			if (obj is MarkerStyle)
				return this.Name.CompareTo(((MarkerStyle)obj).Name);
			else
				return this.Name.CompareTo(obj);
		}
		#endregion
	}
}
