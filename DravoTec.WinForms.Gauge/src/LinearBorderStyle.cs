/*
 * Represents a gauge linear-border or thermometer style as a value type that pairs a name with an
 * optional built-in enum value. Names are looked up, trimmed and lower-cased, in a lazily built
 * table. A name missing from the table leaves the enum null and is handed to
 * ResourceLibrary.Current as a custom style. A default-initialized value becomes the first
 * built-in style the first time its name or enum is read. Equality, hashing, ordering and string
 * conversion all work on the name, and persistence writes the enum and then the name.
 */
using System;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Designer;
using System.ComponentModel;
using System.Collections;
using DravoTec.WinForms.Gauge;


namespace DravoTec.WinForms.Gauge
{	
	#region LinearBorderStyleTypeConverter
	/// <summary>
	/// Gives the property grid a converter for this struct by passing its type to the shared
	/// StyleTypeConverter base.
	/// </summary>
	internal class LinearBorderStyleTypeConverter : StyleTypeConverter
	{
		public LinearBorderStyleTypeConverter() : base(typeof(LinearBorderStyle))
		{}
	}
	#endregion


	[TypeConverter(typeof(LinearBorderStyleTypeConverter))]
	[StyleDescription("Linear Border")]
	[StyleCategory("Linear, Thermometer")]
	public struct LinearBorderStyle : IStyle, IComparable, IPersistable
	{
		/// <summary>
		/// Name as given by the caller, untrimmed and with its casing kept; null only in a
		/// default-initialized struct until UpdateDefaultStyle runs.
		/// </summary>
		string m_styleName;
		/// <summary>
		/// Boxed NativeStyle for a built-in name, null for a custom one; BuiltIn tests exactly
		/// this.
		/// </summary>
		Enum m_nativeStyle;

		#region Unresolved style cache
		/// <summary>
		/// Each member needs a lower-case key in FillHash and a matching static property; a member
		/// left out of FillHash would make its name resolve as a custom style.
		/// </summary>
		internal enum NativeStyle
		{
			LinearBorder01,
			LinearBorder02,
			LinearBorder03,
			LinearBorder04,
			LinearBorder05,
			LinearBorder06,
			LinearBorder07,
			LinearBorder08,
			LinearBorder09,
			LinearBorder10,
			LinearBorder11,
			LinearBorder12,
			LinearBorder13,
			LinearBorder14,
			LinearBorder15,
			LinearBorder16,
			LinearBorder17,
			LinearBorder18,
			LinearBorder19,
			LinearBorder20,
			Thermometer01,
			Thermometer02,
			Thermometer03
		}

		/// <summary>
		/// Maps lower-case names to NativeStyle; built once, on first use of the public
		/// constructor, and shared by every instance.
		/// </summary>
		static Hashtable s_hash = null;
		static object s_lock = new Object();

		static void FillHash()
		{
			s_hash = new Hashtable();
	
			s_hash["linearborder01"] = NativeStyle.LinearBorder01;
			s_hash["linearborder02"] = NativeStyle.LinearBorder02;
			s_hash["linearborder03"] = NativeStyle.LinearBorder03;
			s_hash["linearborder04"] = NativeStyle.LinearBorder04;
			s_hash["linearborder05"] = NativeStyle.LinearBorder05;
			s_hash["linearborder06"] = NativeStyle.LinearBorder06;
			s_hash["linearborder07"] = NativeStyle.LinearBorder07;
			s_hash["linearborder08"] = NativeStyle.LinearBorder08;
			s_hash["linearborder09"] = NativeStyle.LinearBorder09;
			s_hash["linearborder10"] = NativeStyle.LinearBorder10;
			s_hash["linearborder11"] = NativeStyle.LinearBorder11;
			s_hash["linearborder12"] = NativeStyle.LinearBorder12;
			s_hash["linearborder13"] = NativeStyle.LinearBorder13;
			s_hash["linearborder14"] = NativeStyle.LinearBorder14;
			s_hash["linearborder15"] = NativeStyle.LinearBorder15;
			s_hash["linearborder16"] = NativeStyle.LinearBorder16;
			s_hash["linearborder17"] = NativeStyle.LinearBorder17;
			s_hash["linearborder18"] = NativeStyle.LinearBorder18;
			s_hash["linearborder19"] = NativeStyle.LinearBorder19;
			s_hash["linearborder20"] = NativeStyle.LinearBorder20;
			s_hash["thermometer01"] = NativeStyle.Thermometer01;
			s_hash["thermometer02"] = NativeStyle.Thermometer02;
			s_hash["thermometer03"] = NativeStyle.Thermometer03;
		}
		#endregion

		#region Public interface

		/// <summary>
		/// Validates the name, looks it up and, when nothing matches, asks the resource library to
		/// resolve it. For example " LinearBorder05 " becomes the key "linearborder05" and is
		/// built-in, while the stored name keeps its spaces.
		/// </summary>
		public LinearBorderStyle(string styleName)
		{
			if (styleName == null)
				throw new ArgumentNullException("styleName");

			// A whitespace-only name would trim to an empty key, so it is rejected here.
			if (styleName.Trim() == string.Empty)
				throw new ArgumentException("The style name should not be an empty string.", "styleName");

			m_styleName = styleName;

			// Checked again inside the lock so two threads racing on first use do not both build
			// the table.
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
		
			// The Hashtable indexer returns null for an absent key, which is how an unknown name
			// ends up with a null enum.
			m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];

			if (!BuiltIn)
			{
				try
				{
					// Any exception from custom resolution is rethrown as ArgumentException,
					// keeping the original as the inner exception.
					ResourceLibrary.Current.ResolveCustomStyle(this);
				}
				catch (Exception e)
				{
					throw new ArgumentException("The name of the style is not valid.", "styleName", e);
				}
			}
		}

		/// <summary>
		/// Used only by the static properties; it skips validation, the table and the resource
		/// library, because the name and the enum already match.
		/// </summary>
		private LinearBorderStyle(string styleName, NativeStyle nativeStyle)
		{
			m_styleName = styleName;
			m_nativeStyle = nativeStyle;
		}

		/// <summary>
		/// Gets the built-in styles from StyleUtils for this type and copies the returned list into
		/// a typed array.
		/// </summary>
		public static LinearBorderStyle[] GetBuiltInStyles()
		{
			return (LinearBorderStyle[]) StyleUtils.GetBuiltInStylesInArray(typeof(LinearBorderStyle)).ToArray(typeof(LinearBorderStyle));
		}

		[StyleMappingCategory(0)]
		public static LinearBorderStyle LinearBorder01
		{
			get { return new LinearBorderStyle("LinearBorder01", NativeStyle.LinearBorder01); }
		}

		public static LinearBorderStyle LinearBorder02
		{
			get { return new LinearBorderStyle("LinearBorder02", NativeStyle.LinearBorder02); }
		}

		public static LinearBorderStyle LinearBorder03
		{
			get { return new LinearBorderStyle("LinearBorder03", NativeStyle.LinearBorder03); }
		}

		public static LinearBorderStyle LinearBorder04
		{
			get { return new LinearBorderStyle("LinearBorder04", NativeStyle.LinearBorder04); }
		}

		public static LinearBorderStyle LinearBorder05
		{
			get { return new LinearBorderStyle("LinearBorder05", NativeStyle.LinearBorder05); }
		}

		public static LinearBorderStyle LinearBorder06
		{
			get { return new LinearBorderStyle("LinearBorder06", NativeStyle.LinearBorder06); }
		}

		public static LinearBorderStyle LinearBorder07
		{
			get { return new LinearBorderStyle("LinearBorder07", NativeStyle.LinearBorder07); }
		}

		public static LinearBorderStyle LinearBorder08
		{
			get { return new LinearBorderStyle("LinearBorder08", NativeStyle.LinearBorder08); }
		}

		public static LinearBorderStyle LinearBorder09
		{
			get { return new LinearBorderStyle("LinearBorder09", NativeStyle.LinearBorder09); }
		}

		public static LinearBorderStyle LinearBorder10
		{
			get { return new LinearBorderStyle("LinearBorder10", NativeStyle.LinearBorder10); }
		}

		public static LinearBorderStyle LinearBorder11
		{
			get { return new LinearBorderStyle("LinearBorder11", NativeStyle.LinearBorder11); }
		}

		public static LinearBorderStyle LinearBorder12
		{
			get { return new LinearBorderStyle("LinearBorder12", NativeStyle.LinearBorder12); }
		}

		public static LinearBorderStyle LinearBorder13
		{
			get { return new LinearBorderStyle("LinearBorder13", NativeStyle.LinearBorder13); }
		}

		public static LinearBorderStyle LinearBorder14
		{
			get { return new LinearBorderStyle("LinearBorder14", NativeStyle.LinearBorder14); }
		}

		public static LinearBorderStyle LinearBorder15
		{
			get { return new LinearBorderStyle("LinearBorder15", NativeStyle.LinearBorder15); }
		}

		public static LinearBorderStyle LinearBorder16
		{
			get { return new LinearBorderStyle("LinearBorder16", NativeStyle.LinearBorder16); }
		}

		public static LinearBorderStyle LinearBorder17
		{
			get { return new LinearBorderStyle("LinearBorder17", NativeStyle.LinearBorder17); }
		}

		public static LinearBorderStyle LinearBorder18
		{
			get { return new LinearBorderStyle("LinearBorder18", NativeStyle.LinearBorder18); }
		}

		public static LinearBorderStyle LinearBorder19
		{
			get { return new LinearBorderStyle("LinearBorder19", NativeStyle.LinearBorder19); }
		}

		public static LinearBorderStyle LinearBorder20
		{
			get { return new LinearBorderStyle("LinearBorder20", NativeStyle.LinearBorder20); }
		}

		[StyleMappingCategory(1)]
		public static LinearBorderStyle Thermometer01
		{
			get { return new LinearBorderStyle("Thermometer01", NativeStyle.Thermometer01); }
		}

		public static LinearBorderStyle Thermometer02
		{
			get { return new LinearBorderStyle("Thermometer02", NativeStyle.Thermometer02); }
		}

		public static LinearBorderStyle Thermometer03
		{
			get { return new LinearBorderStyle("Thermometer03", NativeStyle.Thermometer03); }
		}
		#endregion

		#region Implementation

		/// <summary>
		/// Turns a default-initialized struct, whose name is null, into the LinearBorder01 style.
		/// It takes the name by scanning the table for that value, so the name becomes the
		/// lower-case "linearborder01". A value whose name is already set is left unchanged.
		/// </summary>
		void UpdateDefaultStyle()
		{
			if (m_styleName == null)
			{
				// Invoking the constructor just to force s_hash being initialized.
				new LinearBorderStyle("LinearBorder01");
				m_nativeStyle = NativeStyle.LinearBorder01;

				foreach (DictionaryEntry entry in s_hash)
				{
					if ((NativeStyle) entry.Value == NativeStyle.LinearBorder01)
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
		
		/// <summary>
		/// Also true after Load, because the enum read there is always boxed into the field.
		/// </summary>
		public bool BuiltIn
		{
			get { return m_nativeStyle != null; }
		}

		/// <summary>
		/// Compares names with case-sensitive string equality, so "LinearBorder01" and
		/// "linearborder01" count as different styles.
		/// </summary>
		public static bool operator ==(LinearBorderStyle lhs, LinearBorderStyle rhs)
		{
			return lhs.Name == rhs.Name;
		}

		public static bool operator !=(LinearBorderStyle lhs, LinearBorderStyle rhs)
		{
			return !(lhs == rhs);
		}
		#endregion

		#region IPersistable Members

		/// <summary>
		/// Reads the enum before the name; a saved custom style comes back with LinearBorder01 as
		/// its enum and its own name.
		/// </summary>
		void IPersistable.Load(IPersistReader reader)
		{
			bool hasDefaultValue;
			m_nativeStyle = (NativeStyle) reader.ReadEnum("NativeStyle", typeof(NativeStyle), out hasDefaultValue);
			reader.Read("Name", ref m_styleName);
		}

		void IPersistable.Save(IPersistWriter writer)
		{
			// Makes a default-initialized value write LinearBorder01 and a name, not a null name.
			this.UpdateDefaultStyle();
			// A custom style has a null m_nativeStyle and writes LinearBorder01.
			writer.WriteEnum("NativeStyle", m_nativeStyle == null ? (ulong) NativeStyle.LinearBorder01 : (ulong) ((NativeStyle)m_nativeStyle), typeof(NativeStyle));
			writer.Write("Name", m_styleName);
		}
		#endregion

		#region object overrided methods

		public override int GetHashCode()
		{
			return this.Name.GetHashCode();
		}

		public static explicit operator string(LinearBorderStyle style)
		{
			return style.Name;
		}

		/// <summary>
		/// Runs the validating constructor, so an empty or unresolvable name throws during the
		/// conversion.
		/// </summary>
		public static implicit operator LinearBorderStyle(string styleName)
		{
			return new LinearBorderStyle(styleName);
		}

		/// <summary>
		/// Accepts a plain string or another style and compares names case-sensitively; any other
		/// object, null included, is unequal.
		/// </summary>
		public override bool Equals(object obj)
		{
			if (obj is string)
				return this.Name == (string)obj;
			else if (obj is LinearBorderStyle)
				return this.Name == ((LinearBorderStyle)obj).Name;
			return false;
		}

		public override string ToString()
		{
			return this.Name;
		}

		#endregion

		#region IComparable implemmentation

		/// <summary>
		/// Orders by name; any other argument goes to String.CompareTo(object), which returns 1 for
		/// null and throws ArgumentException for a non-string.
		/// </summary>
		int IComparable.CompareTo(object obj)
		{
			if (obj is LinearBorderStyle)
				return this.Name.CompareTo(((LinearBorderStyle)obj).Name);
			else
				return this.Name.CompareTo(obj);
		}
		#endregion
	}
}
