/*
 * Represents a thousand-marker style as a value that pairs a name with an optional built-in enum
 * value. The public constructor trims and lowercases the name to look it up in a static table
 * shared by all instances and built on first use. When no entry matches, the resource library must
 * accept the name or the constructor throws. Equality, hashing, ordering and text conversion all
 * go through Name, so two styles match only when their names are the same string, case included. A
 * default-initialized value gets the normal style filled in when Name, the native value or Save is
 * first reached.
 */
using System;
using System.Collections;
using System.ComponentModel;

using DravoTec.WinForms.Gauge.Customization;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Designer;

namespace DravoTec.WinForms.Gauge.Customization
{
	/// <summary>
	/// Passes the struct's type to the shared base converter; the TypeConverter attribute on the
	/// struct routes conversions of ThousandMarkerStyle here.
	/// </summary>
	class ThousandMarkerStyleTypeConverter : StyleTypeConverter 
	{
		public ThousandMarkerStyleTypeConverter():base(typeof(ThousandMarkerStyle))
		{
		}
	}

	/// <summary>
	/// Predefined styles for thousand markers.
	/// </summary>
	[TypeConverter(typeof(ThousandMarkerStyleTypeConverter))]
	public struct ThousandMarkerStyle 
		: IStyle, IComparable, IPersistable
	{
		internal enum NativeStyle
		{
			Normal,
			Italic
		}

		/// <summary>
		/// Maps lowercase names to NativeStyle values and stays null until the first public
		/// constructor call fills it under s_lock.
		/// </summary>
		static Hashtable s_hash = null;
		static object s_lock = new object();

		static void FillHash()
		{
			s_hash = new Hashtable();
			s_hash["normal"] = NativeStyle.Normal;
			s_hash["italic"] = NativeStyle.Italic;
		}

		string m_styleName;
		/// <summary>
		/// Holds a boxed NativeStyle for built-in names and null for a custom style; BuiltIn tests
		/// only this field.
		/// </summary>
		Enum m_nativeStyle;

		/// <summary>
		/// Auto generated.
		/// </summary>
		public ThousandMarkerStyle(string styleName)
		{
			if(styleName==null)
				throw new ArgumentNullException("styleName");
			// A name that is empty after trimming, such as three spaces, is rejected before any
			// lookup.
			if(styleName.Trim()==String.Empty)
				throw new ArgumentException("The style name should not be an empty string.","styleName");
			// Stored untrimmed and in its original case, so new ThousandMarkerStyle(" Italic")
			// keeps the space in Name while still finding the Italic entry.
			m_styleName = styleName;
			if(s_hash==null)
			{
				lock(s_lock)
				{
					// Checked again inside the lock so concurrent first callers build the table
					// only once.
					if(s_hash==null)
					{
						FillHash();
					}
				}
			}
			// For a missing key the Hashtable indexer returns null, which leaves the style
			// non-built-in.
			m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];
			if(!BuiltIn)
			{
				try
				{
					// A failure to resolve a custom name surfaces as ArgumentException, with the
					// original exception as the inner exception.
					ResourceLibrary.Current.ResolveCustomStyle(this);
				}
				catch(Exception ex)
				{
					// invalid name
					throw new ArgumentException("The name of the style is not valid.","styleName",ex);
				}
			}
		}

		ThousandMarkerStyle(string styleName, NativeStyle nativeStyle)
		{
			m_styleName = styleName;
			m_nativeStyle = nativeStyle;
		}


		/// <summary>
		/// Auto generated.
		/// </summary>
		public static ThousandMarkerStyle[] GetBuiltInStyles()
		{
			return (ThousandMarkerStyle[])StyleUtils.GetBuiltInStylesInArray(typeof(ThousandMarkerStyle)).ToArray(typeof(ThousandMarkerStyle));
		}

		public static ThousandMarkerStyle Normal {get {return new ThousandMarkerStyle("Normal", NativeStyle.Normal);}}
		public static ThousandMarkerStyle Italic {get {return new ThousandMarkerStyle("Italic", NativeStyle.Italic);}}
		private void UpdateDefaultStyle()
		{
			// if used without resource property
			if(m_styleName==null)
			{
				// The result is discarded; constructing it makes sure s_hash is built before the
				// loop below reads it.
				new ThousandMarkerStyle("Normal");
				m_nativeStyle = NativeStyle.Normal;
				// Only the key "normal" maps to Normal, so a default value ends up named lowercase
				// "normal", which is unequal under == to ThousandMarkerStyle.Normal, named
				// "Normal".
				foreach(DictionaryEntry de in s_hash)
				{
					if((NativeStyle)de.Value==NativeStyle.Normal)
					{
						m_styleName = (String)de.Key;
						break;
					}
				}
			}
		}

		/// <summary>
		/// The name of the current style.
		/// </summary>
		public string Name
		{
			get
			{
				UpdateDefaultStyle();
				return m_styleName;
			}
		}

		Enum IStyle.NativeStyleValue
		{
			get
			{
				UpdateDefaultStyle();
				return m_nativeStyle;
			}
		}

		/// <summary>
		/// Is style one of the standard ones.
		/// </summary>
		public bool BuiltIn {get {return m_nativeStyle!=null;}}

		/// <summary>
		/// Auto generated.
		/// </summary>
		public static bool operator == (ThousandMarkerStyle lhs, ThousandMarkerStyle rhs)
		{
			// Compares only names, using ordinal case-sensitive string equality, so new
			// ThousandMarkerStyle("italic") and Italic differ.
			return (lhs.Name==rhs.Name);
		}

		/// <summary>
		/// Auto generated.
		/// </summary>
		public static bool operator !=(ThousandMarkerStyle lhs, ThousandMarkerStyle rhs)
		{
			return !(lhs==rhs);
		}

		/// <summary>
		/// Auto generated.
		/// </summary>
		void IPersistable.Load(IPersistReader reader)
		{
			bool isBuiltIn;
			// The cast stores a boxed NativeStyle, so BuiltIn is true after loading.
			m_nativeStyle = (ThousandMarkerStyle.NativeStyle)reader.ReadEnum("NativeStyle",typeof(ThousandMarkerStyle.NativeStyle),out isBuiltIn);
			reader.Read("Name",ref m_styleName);
		}

		/// <summary>
		/// Auto generated.
		/// </summary>
		void IPersistable.Save(IPersistWriter writer)
		{
			UpdateDefaultStyle();
			// A custom style, whose native value is null, is written as Normal together with its
			// own name.
			writer.WriteEnum("NativeStyle",m_nativeStyle==null ? (ulong)ThousandMarkerStyle.NativeStyle.Normal : (ulong)(ThousandMarkerStyle.NativeStyle)m_nativeStyle,typeof(ThousandMarkerStyle.NativeStyle));
			writer.Write("Name",m_styleName);
		}

		/// <summary>
		/// Returns a hash code for this object.
		/// </summary>
		public override int GetHashCode()
		{
			return Name.GetHashCode();
		}

		/// <summary>
		/// Converts <see cref="ThousandMarkerStyle"/> to string.
		/// </summary>
		public static explicit operator String(ThousandMarkerStyle style)
		{
			return style.Name;
		}

		/// <summary>
		/// Converts string to ThousandMarkerStyle. The string should be a valid name.
		/// </summary>
		public static implicit operator ThousandMarkerStyle(String styleName)
		{
			// Runs the validating constructor, so converting null or an unresolvable name throws.
			return new ThousandMarkerStyle(styleName);
		}

		/// <summary>
		/// Auto generated.
		/// </summary>
		public override bool Equals(object obj)
		{
			if(obj is String)
				return this.Name==(String)obj;
			else if(obj is ThousandMarkerStyle)
				return this.Name==((ThousandMarkerStyle)obj).Name;
			return false;
		}

		/// <summary>
		/// Auto generated.
		/// </summary>
		public override string ToString()
		{
			return this.Name;
		}


		/// <summary>
		/// Auto generated.
		/// </summary>
		int IComparable.CompareTo(object obj)
		{
			if(obj is ThousandMarkerStyle)
				return Name.CompareTo(((ThousandMarkerStyle)obj).Name);
			else
				return Name.CompareTo(obj);
		}
	}
}
