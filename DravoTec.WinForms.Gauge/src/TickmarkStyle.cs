namespace DravoTec.WinForms.Gauge
{
	using System;
	using DravoTec.WinForms.Gauge.Primitives;
	using System.ComponentModel;
	using System.Collections;

	/// <summary>
	/// Defines the tickmark appearance.
	/// </summary>
	[TypeConverter(typeof(TickmarkStyleTypeConverter))]
	[StyleDescription("Tickmark")]
	public struct TickmarkStyle : IStyle, IComparable, SysaVo.WinForms.Internal.IPersistable
	{
		/// <summary>
		/// Built-in designs. Save hands the writer each member's numeric value, so inserting or
		/// reordering members changes the value written for existing ones.
		/// </summary>
		internal enum NativeStyle
		{
			Tickmark01_1,
			Tickmark01_2,
			Tickmark01_3,
			Tickmark01_4,
			Tickmark02_1,
			Tickmark02_2,
			Tickmark02_3,
			Tickmark02_4,
			Tickmark03_1,
			Tickmark03_2,
			Tickmark03_3,
			Tickmark03_4,
			Tickmark04_1,
			Tickmark04_2,
			Tickmark04_3,
			Tickmark04_4,
			Tickmark05_1,
			Tickmark05_2,
			Tickmark05_3,
			Tickmark05_4,
			Tickmark06_1,
			Tickmark06_2,
			Tickmark06_3,
			Tickmark06_4,
			Tickmark07_1,
			Tickmark07_2,
			Tickmark07_3,
			Tickmark07_4,
			Tickmark08_1,
			Tickmark08_2,
			Tickmark08_3,
			Tickmark08_4,
			Tickmark09_1,
			Tickmark09_2,
			Tickmark09_3,
			Tickmark09_4,
			Tickmark10_1,
			Tickmark10_2,
			Tickmark10_3,
			Tickmark10_4,
			Tickmark11_1,
			Tickmark11_2,
			Tickmark11_3,
			Tickmark11_4,
			Tickmark12_1,
			Tickmark12_2,
			Tickmark12_3,
			Tickmark12_4,
			None
		}


		/// <summary>
		/// Maps lower-case names to NativeStyle values. It is filled on first use by the string
		/// constructor; the static properties and the private constructor never read it.
		/// </summary>
		private static Hashtable		s_hash = null;
		private static object			s_lock = new object();

		#region Ctor
		/// <summary>
		/// Keys must stay lower case because the constructor trims and lowers the name before the
		/// lookup. A member added to NativeStyle needs an entry here too. Without one, its name
		/// passed as a string is sent to the custom style library instead.
		/// </summary>
		private static void FillHash()
		{
			s_hash = new Hashtable();
			s_hash["tickmark01_1"] = NativeStyle.Tickmark01_1;
			s_hash["tickmark01_2"] = NativeStyle.Tickmark01_2;
			s_hash["tickmark01_3"] = NativeStyle.Tickmark01_3;
			s_hash["tickmark01_4"] = NativeStyle.Tickmark01_4;
			s_hash["tickmark02_1"] = NativeStyle.Tickmark02_1;
			s_hash["tickmark02_2"] = NativeStyle.Tickmark02_2;
			s_hash["tickmark02_3"] = NativeStyle.Tickmark02_3;
			s_hash["tickmark02_4"] = NativeStyle.Tickmark02_4;
			s_hash["tickmark03_1"] = NativeStyle.Tickmark03_1;
			s_hash["tickmark03_2"] = NativeStyle.Tickmark03_2;
			s_hash["tickmark03_3"] = NativeStyle.Tickmark03_3;
			s_hash["tickmark03_4"] = NativeStyle.Tickmark03_4;
			s_hash["tickmark04_1"] = NativeStyle.Tickmark04_1;
			s_hash["tickmark04_2"] = NativeStyle.Tickmark04_2;
			s_hash["tickmark04_3"] = NativeStyle.Tickmark04_3;
			s_hash["tickmark04_4"] = NativeStyle.Tickmark04_4;
			s_hash["tickmark05_1"] = NativeStyle.Tickmark05_1;
			s_hash["tickmark05_2"] = NativeStyle.Tickmark05_2;
			s_hash["tickmark05_3"] = NativeStyle.Tickmark05_3;
			s_hash["tickmark05_4"] = NativeStyle.Tickmark05_4;
			s_hash["tickmark06_1"] = NativeStyle.Tickmark06_1;
			s_hash["tickmark06_2"] = NativeStyle.Tickmark06_2;
			s_hash["tickmark06_3"] = NativeStyle.Tickmark06_3;
			s_hash["tickmark06_4"] = NativeStyle.Tickmark06_4;
			s_hash["tickmark07_1"] = NativeStyle.Tickmark07_1;
			s_hash["tickmark07_2"] = NativeStyle.Tickmark07_2;
			s_hash["tickmark07_3"] = NativeStyle.Tickmark07_3;
			s_hash["tickmark07_4"] = NativeStyle.Tickmark07_4;
			s_hash["tickmark08_1"] = NativeStyle.Tickmark08_1;
			s_hash["tickmark08_2"] = NativeStyle.Tickmark08_2;
			s_hash["tickmark08_3"] = NativeStyle.Tickmark08_3;
			s_hash["tickmark08_4"] = NativeStyle.Tickmark08_4;
			s_hash["tickmark09_1"] = NativeStyle.Tickmark09_1;
			s_hash["tickmark09_2"] = NativeStyle.Tickmark09_2;
			s_hash["tickmark09_3"] = NativeStyle.Tickmark09_3;
			s_hash["tickmark09_4"] = NativeStyle.Tickmark09_4;
			s_hash["tickmark10_1"] = NativeStyle.Tickmark10_1;
			s_hash["tickmark10_2"] = NativeStyle.Tickmark10_2;
			s_hash["tickmark10_3"] = NativeStyle.Tickmark10_3;
			s_hash["tickmark10_4"] = NativeStyle.Tickmark10_4;
			s_hash["tickmark11_1"] = NativeStyle.Tickmark11_1;
			s_hash["tickmark11_2"] = NativeStyle.Tickmark11_2;
			s_hash["tickmark11_3"] = NativeStyle.Tickmark11_3;
			s_hash["tickmark11_4"] = NativeStyle.Tickmark11_4;
			s_hash["tickmark12_1"] = NativeStyle.Tickmark12_1;
			s_hash["tickmark12_2"] = NativeStyle.Tickmark12_2;
			s_hash["tickmark12_3"] = NativeStyle.Tickmark12_3;
			s_hash["tickmark12_4"] = NativeStyle.Tickmark12_4;
			s_hash["none"] = NativeStyle.None;
		}
		/// <summary>
		/// Constructs a tickmark style from a string reference.
		/// </summary>
		/// <param name="styleName">Supported strings:
		/// "Tickmark01_1", "Tickmark01_2", "Tickmark01_3", "Tickmark01_4", 
		/// "Tickmark02_1", "Tickmark02_2", "Tickmark02_3", "Tickmark02_4", 
		/// "Tickmark03_1", "Tickmark03_2", "Tickmark03_3", "Tickmark03_4", 
		/// "Tickmark04_1", "Tickmark04_2", "Tickmark04_3", "Tickmark04_4", 
		/// "Tickmark05_1", "Tickmark05_2", "Tickmark05_3", "Tickmark05_4", 
		/// "Tickmark06_1", "Tickmark06_2", "Tickmark06_3", "Tickmark06_4", 
		/// "Tickmark07_1", "Tickmark07_2", "Tickmark07_3", "Tickmark07_4", 
		/// "Tickmark08_1", "Tickmark08_2", "Tickmark08_3", "Tickmark08_4", 
		/// "Tickmark09_1", "Tickmark09_2", "Tickmark09_3", "Tickmark09_4", 
		/// "Tickmark10_1", "Tickmark10_2", "Tickmark10_3", "Tickmark10_4", 
		/// "Tickmark11_1", "Tickmark11_2", "Tickmark11_3", "Tickmark11_4", 
		/// "Tickmark12_1", "Tickmark12_2", "Tickmark12_3" and "Tickmark12_4".
		/// </param>
		public TickmarkStyle(string styleName)
		{
			// Null and blank names are rejected before any lookup, since a blank name could never
			// match a key.
			if (styleName == null)
				throw new ArgumentNullException("styleName");
			if (styleName.Trim() == string.Empty)
				throw new ArgumentException("The style name should not be an empty string.", "styleName");

			// The name is stored as given, untrimmed and in its original case; only the lookup key
			// is normalized. Equality and hashing use this stored text, so "tickmark01_1" and
			// "Tickmark01_1" select the same design but compare as different names.
			m_styleName = styleName;

			// The table is built once under s_lock. The second null check stops a thread that
			// waited on the lock from filling it again.
			if (s_hash == null)
			{
				lock(s_lock)
				{
					if (s_hash == null)
						FillHash();
				}
			}

			// Hashtable returns null for a missing key, and casting null to Enum gives null. So an
			// unknown name leaves m_nativeStyle null and BuiltIn false.
			m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];
			if (!BuiltIn)
				try
				{
					// A name that is not built in must be known to the custom style library.
					// Anything that lookup throws is rethrown as ArgumentException, with the
					// original as the inner exception.
					DravoTec.WinForms.Gauge.Customization.ResourceLibrary.Current.ResolveCustomStyle(this);
				}
				catch (Exception ex)
				{
					throw new ArgumentException("The name of the style is not valid.", "styleName", ex);
				}
		}

		/// <summary>
		/// Used by the static properties. It skips validation, the table and the custom library, so
		/// the name and value passed in must belong together.
		/// </summary>
		private TickmarkStyle(string styleName, NativeStyle nativeStyle)
		{
			m_styleName = styleName;
			m_nativeStyle = nativeStyle;
		}
		#endregion

		#region Methods
		/// <summary>
		/// Returns an array of all built in tickmark styles supported by DravoTec Gauge engine.
		/// </summary>
		public static TickmarkStyle[] GetBuiltInStyles()
		{
			// ToArray copies into a new array, so callers can change the result without affecting
			// later calls.
			return (TickmarkStyle[])StyleUtils.GetBuiltInStylesInArray(typeof(TickmarkStyle)).ToArray(typeof(TickmarkStyle));
		}
		#endregion

		#region Static Members
		/// <summary>
		/// Used to access the built in tickmark style Tickmark01_1.
		/// </summary>
		public static TickmarkStyle Tickmark01_1
		{
			get
			{
				// Each access builds a new value without any lookup. The text given here is what
				// Name, ToString and equality report.
				return new TickmarkStyle("Tickmark01_1", NativeStyle.Tickmark01_1);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark01_2.
		/// </summary>
		public static TickmarkStyle Tickmark01_2
		{
			get
			{
				return new TickmarkStyle("Tickmark01_2", NativeStyle.Tickmark01_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark01_3.
		/// </summary>
		public static TickmarkStyle Tickmark01_3
		{
			get
			{
				return new TickmarkStyle("Tickmark01_3", NativeStyle.Tickmark01_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark01_4.
		/// </summary>
		public static TickmarkStyle Tickmark01_4
		{
			get
			{
				return new TickmarkStyle("Tickmark01_4", NativeStyle.Tickmark01_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark02_1.
		/// </summary>
		public static TickmarkStyle Tickmark02_1
		{
			get
			{
				return new TickmarkStyle("Tickmark02_1", NativeStyle.Tickmark02_1);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark02_2.
		/// </summary>
		public static TickmarkStyle Tickmark02_2
		{
			get
			{
				return new TickmarkStyle("Tickmark02_2", NativeStyle.Tickmark02_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark02_3.
		/// </summary>
		public static TickmarkStyle Tickmark02_3
		{
			get
			{
				return new TickmarkStyle("Tickmark02_3", NativeStyle.Tickmark02_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark02_4.
		/// </summary>
		public static TickmarkStyle Tickmark02_4
		{
			get
			{
				return new TickmarkStyle("Tickmark02_4", NativeStyle.Tickmark02_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark03_1.
		/// </summary>
		public static TickmarkStyle Tickmark03_1
		{
			get
			{
				return new TickmarkStyle("Tickmark03_1", NativeStyle.Tickmark03_1);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark03_2.
		/// </summary>
		public static TickmarkStyle Tickmark03_2
		{
			get
			{
				return new TickmarkStyle("Tickmark03_2", NativeStyle.Tickmark03_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark03_3.
		/// </summary>
		public static TickmarkStyle Tickmark03_3
		{
			get
			{
				return new TickmarkStyle("Tickmark03_3", NativeStyle.Tickmark03_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark03_4.
		/// </summary>
		public static TickmarkStyle Tickmark03_4
		{
			get
			{
				return new TickmarkStyle("Tickmark03_4", NativeStyle.Tickmark03_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark04_1.
		/// </summary>
		public static TickmarkStyle Tickmark04_1
		{
			get
			{
				return new TickmarkStyle("Tickmark04_1", NativeStyle.Tickmark04_1);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark04_2.
		/// </summary>
		public static TickmarkStyle Tickmark04_2
		{
			get
			{
				return new TickmarkStyle("Tickmark04_2", NativeStyle.Tickmark04_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark04_3.
		/// </summary>
		public static TickmarkStyle Tickmark04_3
		{
			get
			{
				return new TickmarkStyle("Tickmark04_3", NativeStyle.Tickmark04_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark04_4.
		/// </summary>
		public static TickmarkStyle Tickmark04_4
		{
			get
			{
				return new TickmarkStyle("Tickmark04_4", NativeStyle.Tickmark04_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark05_1.
		/// </summary>
		public static TickmarkStyle Tickmark05_1
		{
			get
			{
				return new TickmarkStyle("Tickmark05_1", NativeStyle.Tickmark05_1);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark05_2.
		/// </summary>
		public static TickmarkStyle Tickmark05_2
		{
			get
			{
				return new TickmarkStyle("Tickmark05_2", NativeStyle.Tickmark05_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark05_3.
		/// </summary>
		public static TickmarkStyle Tickmark05_3
		{
			get
			{
				return new TickmarkStyle("Tickmark05_3", NativeStyle.Tickmark05_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark05_4.
		/// </summary>
		public static TickmarkStyle Tickmark05_4
		{
			get
			{
				return new TickmarkStyle("Tickmark05_4", NativeStyle.Tickmark05_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark06_1.
		/// </summary>
		public static TickmarkStyle Tickmark06_1
		{
			get
			{
				return new TickmarkStyle("Tickmark06_1", NativeStyle.Tickmark06_1);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark06_2.
		/// </summary>
		public static TickmarkStyle Tickmark06_2
		{
			get
			{
				return new TickmarkStyle("Tickmark06_2", NativeStyle.Tickmark06_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark06_3.
		/// </summary>
		public static TickmarkStyle Tickmark06_3
		{
			get
			{
				return new TickmarkStyle("Tickmark06_3", NativeStyle.Tickmark06_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark06_4.
		/// </summary>
		public static TickmarkStyle Tickmark06_4
		{
			get
			{
				return new TickmarkStyle("Tickmark06_4", NativeStyle.Tickmark06_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark07_1.
		/// </summary>
		public static TickmarkStyle Tickmark07_1
		{
			get
			{
				return new TickmarkStyle("Tickmark07_1", NativeStyle.Tickmark07_1);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark07_2.
		/// </summary>
		public static TickmarkStyle Tickmark07_2
		{
			get
			{
				return new TickmarkStyle("Tickmark07_2", NativeStyle.Tickmark07_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark07_3.
		/// </summary>
		public static TickmarkStyle Tickmark07_3
		{
			get
			{
				return new TickmarkStyle("Tickmark07_3", NativeStyle.Tickmark07_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark07_4.
		/// </summary>
		public static TickmarkStyle Tickmark07_4
		{
			get
			{
				return new TickmarkStyle("Tickmark07_4", NativeStyle.Tickmark07_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark08_1.
		/// </summary>
		public static TickmarkStyle Tickmark08_1
		{
			get
			{
				return new TickmarkStyle("Tickmark08_1", NativeStyle.Tickmark08_1);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark08_2.
		/// </summary>
		public static TickmarkStyle Tickmark08_2
		{
			get
			{
				return new TickmarkStyle("Tickmark08_2", NativeStyle.Tickmark08_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark08_3.
		/// </summary>
		public static TickmarkStyle Tickmark08_3
		{
			get
			{
				return new TickmarkStyle("Tickmark08_3", NativeStyle.Tickmark08_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark08_4.
		/// </summary>
		public static TickmarkStyle Tickmark08_4
		{
			get
			{
				return new TickmarkStyle("Tickmark08_4", NativeStyle.Tickmark08_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark09_1.
		/// </summary>
		public static TickmarkStyle Tickmark09_1
		{
			get
			{
				return new TickmarkStyle("Tickmark09_1", NativeStyle.Tickmark09_1);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark09_2.
		/// </summary>
		public static TickmarkStyle Tickmark09_2
		{
			get
			{
				return new TickmarkStyle("Tickmark09_2", NativeStyle.Tickmark09_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark09_3.
		/// </summary>
		public static TickmarkStyle Tickmark09_3
		{
			get
			{
				return new TickmarkStyle("Tickmark09_3", NativeStyle.Tickmark09_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark09_4.
		/// </summary>
		public static TickmarkStyle Tickmark09_4
		{
			get
			{
				return new TickmarkStyle("Tickmark09_4", NativeStyle.Tickmark09_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark10_1.
		/// </summary>
		public static TickmarkStyle Tickmark10_1
		{
			get
			{
				return new TickmarkStyle("Tickmark10_1", NativeStyle.Tickmark10_1);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark10_2.
		/// </summary>
		public static TickmarkStyle Tickmark10_2
		{
			get
			{
				return new TickmarkStyle("Tickmark10_2", NativeStyle.Tickmark10_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark10_3.
		/// </summary>
		public static TickmarkStyle Tickmark10_3
		{
			get
			{
				return new TickmarkStyle("Tickmark10_3", NativeStyle.Tickmark10_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark10_4.
		/// </summary>
		public static TickmarkStyle Tickmark10_4
		{
			get
			{
				return new TickmarkStyle("Tickmark10_4", NativeStyle.Tickmark10_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark11_1.
		/// </summary>
		public static TickmarkStyle Tickmark11_1
		{
			get
			{
				return new TickmarkStyle("Tickmark11_1", NativeStyle.Tickmark11_1);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark11_2.
		/// </summary>
		public static TickmarkStyle Tickmark11_2
		{
			get
			{
				return new TickmarkStyle("Tickmark11_2", NativeStyle.Tickmark11_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark11_3.
		/// </summary>
		public static TickmarkStyle Tickmark11_3
		{
			get
			{
				return new TickmarkStyle("Tickmark11_3", NativeStyle.Tickmark11_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark11_4.
		/// </summary>
		public static TickmarkStyle Tickmark11_4
		{
			get
			{
				return new TickmarkStyle("Tickmark11_4", NativeStyle.Tickmark11_4);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark12_1.
		/// </summary>
		public static TickmarkStyle Tickmark12_1
		{
			get
			{
				return new TickmarkStyle("Tickmark12_1", NativeStyle.Tickmark12_1);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark12_2.
		/// </summary>
		public static TickmarkStyle Tickmark12_2
		{
			get
			{
				return new TickmarkStyle("Tickmark12_2", NativeStyle.Tickmark12_2);
			}
		}

		/// <summary>
		/// Used to access the built in tickmark style Tickmark12_3.
		/// </summary>
		public static TickmarkStyle Tickmark12_3
		{
			get
			{
				return new TickmarkStyle("Tickmark12_3", NativeStyle.Tickmark12_3);
			}
		}	

		/// <summary>
		/// Used to access the built in tickmark style Tickmark12_4.
		/// </summary>
		public static TickmarkStyle Tickmark12_4
		{
			get
			{
				return new TickmarkStyle("Tickmark12_4", NativeStyle.Tickmark12_4);
			}
		}			

		/// <summary>
		/// Used to access the built in tickmark style none.
		/// </summary>
		[NoStyle(true)]
		public static TickmarkStyle None
		{
			get
			{
				return new TickmarkStyle("None", NativeStyle.None);
			}
		}

		#endregion

		#region Properties

		private string  m_styleName;
		private Enum	m_nativeStyle;

		/// <summary>
		/// A default(TickmarkStyle) has a null name and value. The first read of Name or
		/// NativeStyleValue turns it into Tickmark01_1. Because this is a struct, the change lasts
		/// only when the getter runs on a variable, not on a copy.
		/// </summary>
		private void UpdateDefaultStyle()
		{
			if (m_styleName == null)
			{
				// Built only so that s_hash is filled before the loop below reads it; the instance
				// is discarded.
				TickmarkStyle thisStyle = new TickmarkStyle("Tickmark01_1");
				m_nativeStyle = NativeStyle.Tickmark01_1;
				foreach (DictionaryEntry de in s_hash)
					if ((NativeStyle)de.Value == NativeStyle.Tickmark01_1)
					{
						// The key is the lower-case "tickmark01_1", so a default instance reports
						// that spelling.
						m_styleName = (string)de.Key;
						break;
					}
			}
		}

		/// <summary>
		/// Returns the name of the tickmark style.
		/// </summary>
		public string Name
		{
			get
			{
				UpdateDefaultStyle();
				return m_styleName; 
			}
		}

		/// <summary>
		/// Null for a style resolved through the custom library; a boxed NativeStyle for built-in
		/// ones.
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
		/// Returns whether or not the style is a native DravoTec Gauge built in style.
		/// </summary>
		public bool BuiltIn { get { return (m_nativeStyle != null); } }
		#endregion
	
		#region Operators
		/// <summary>
		/// Compares names with ordinal, case-sensitive string equality. The native value is not
		/// consulted, so two instances with the same name are equal whatever they resolve to.
		/// </summary>
		public static bool operator == (TickmarkStyle lhs, TickmarkStyle rhs)
		{
			return (lhs.Name == rhs.Name);
		}

		public static bool operator != (TickmarkStyle lhs, TickmarkStyle rhs)
		{
			return !(lhs == rhs);
		}
		#endregion

		#region IPersistable Implementation
		/// <summary>
		/// Fields are set directly, so no validation, trimming or custom-library resolution runs.
		/// The value read is cast to NativeStyle and boxed, so m_nativeStyle is never left null
		/// here.
		/// </summary>
		void SysaVo.WinForms.Internal.IPersistable.Load(SysaVo.WinForms.Internal.IPersistReader reader)
		{
			bool found;
			m_nativeStyle = (NativeStyle)reader.ReadEnum("NativeStyle", typeof(NativeStyle), out found);
			reader.Read("Name", ref m_styleName);
		}

		void SysaVo.WinForms.Internal.IPersistable.Save(SysaVo.WinForms.Internal.IPersistWriter writer)
		{
			// The native style is written as its underlying number, Tickmark01_1 for a custom
			// style, and the name as stored, untrimmed.
			UpdateDefaultStyle();
			writer.WriteEnum("NativeStyle", m_nativeStyle == null ? (ulong)NativeStyle.Tickmark01_1 : (ulong)((NativeStyle)m_nativeStyle), typeof(NativeStyle));
			writer.Write("Name", m_styleName);
		}
		#endregion

		#region Overrides
		/// <summary>
		/// Serves as a hash function for a particular type. GetHashCode is suitable for use in 
		/// hashing algorithms and data structures such as a hash table.
		/// </summary>
		public override int GetHashCode()
		{
			// Hashes the name so that values equal under Equals and == share a hash code.
			return this.Name.GetHashCode();
		}

		/// <summary>
		/// Explicit conversion from a TickmarkStyle to a string.
		/// </summary>
		public static explicit operator string(TickmarkStyle style)
		{
			return style.Name;
		}

		/// <summary>
		/// Implicit conversion from a string to a TickmarkStyle.
		/// </summary>
		public static implicit operator TickmarkStyle(string styleName)
		{
			// This conversion can throw. A null, blank or unknown name raises the constructor's
			// exceptions, so assigning a string may fail at run time.
			return new TickmarkStyle(styleName);
		}
		
		/// <summary>
		/// Determines whether the specified System.Object is equal to the current System.Object.
		/// </summary>
		public override bool Equals(object obj)
		{
			// A string is compared with the stored name exactly, not through the table, so
			// "TICKMARK01_1" does not equal Tickmark01_1.
			if (obj is string)
			{
				return this.Name == (string)obj;
			}
			else if (obj is TickmarkStyle)
			{
				return this.Name == ((TickmarkStyle)obj).Name;
			}
			else
				return false;
		}
		
		/// <summary>
		/// Returns the name of the tickmark style.
		/// </summary>
		public override string ToString()
		{ 
			return this.Name;
		}
		#endregion

		#region IComparable Implementation
		
		/// <summary>
		/// Orders by name with string.CompareTo, which is culture-sensitive. A null argument gives
		/// a positive result. Any other argument that is not a string makes string.CompareTo throw
		/// ArgumentException.
		/// </summary>
		int IComparable.CompareTo (object obj)
		{
			if (obj is TickmarkStyle)
				return this.Name.CompareTo(((TickmarkStyle)obj).Name);
			else 
				return this.Name.CompareTo(obj);
		}
		#endregion
	}
}
