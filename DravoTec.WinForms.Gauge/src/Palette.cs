/*
 * Represents a palette as a value that pairs a name with an optional built-in enum value. The
 * public constructor trims and lowercases the name and looks it up in a static table built on
 * first use. In that table several alias keys can lead to the same palette. Names with no entry
 * must be accepted by the resource library's custom-style resolver, or construction fails. The
 * static properties build built-in palettes directly, while the constructor and the implicit
 * string conversion go through the lookup. Equality, hashing, ordering and text conversion all use
 * Name, and a default-initialized value is filled in as the default palette the first time Name,
 * the native value or Save is reached.
 */
using System;
using System.Collections;
using System.ComponentModel;

using DravoTec.WinForms.Gauge.Customization;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Contains palettes supported within the Charting library.
	/// </summary>
	[TypeConverter(typeof(PaletteTypeConverter))]
	public struct Palette : IStyle, IComparable, IPersistable
	{
		/// <summary>
		/// Members take implicit values from their position, so Default is 0; Save writes these
		/// numbers, so inserting or reordering members changes what is written for a given palette.
		/// A member can be reached by name only through keys that FillHash maps to it.
		/// </summary>
		internal enum NativeStyle
		{
			Default,
			Alternate,
			Autumn,
			BellTown,
			BlackForest,
			Breeze,
			BrownSugar,
			Cardinal,
			DravoTec6,
			Classic,
			SP_Classic,
			Colorful,
			Citrus,
			AltPastels,
			DarkPastels,
			SP_DefaultTheme,
			Earthtones,
			Granite,
			HighContrast,
			Jet,
			Lacquer,
			Lichen,
			LilacsInMist,
			Mesa,
			ModernBusiness,
			NatureAdventure,
			NatureSky,
			Obsidian,
			Oceanica,
			Petal,
			Plastic,
			Professional,
			RainyDay,
			Reflector,
			SandAndSky,
			SP_Simple,
			Simple,
			Slate,
			SnowyPine,
			Verdant,
			Vintage,
			Vivid,
			Wheat,
			Windows,
			DravoTec7,
			BlackAndBlue,
			Blues,
			DravoTec5,
			Grayscale,
			Greens,
			Lite,
			Magentas,
			Metro,
			MobileDark,
			MobileLight,
			Mocha,
			Oranges,
			Pastels,
			Purples,
			Reds,
			RobotDark,
			RobotLight
		}

		/// <summary>
		/// Shared by every Palette value; null until the first public constructor call fills it
		/// under s_lock.
		/// </summary>
		static Hashtable s_hash = null;
		static object s_lock = new object();

		/// <summary>
		/// Keys must be lowercase, because lookups lowercase the trimmed name before indexing; a
		/// key with capitals could never match.
		/// </summary>
		static void FillHash()
		{
			s_hash = new Hashtable();
			s_hash["default"] = NativeStyle.Default;
			s_hash["alternate"] = NativeStyle.Alternate;
			// Prefixed aliases resolve to the same member as the plain key, so "Alternate" and its
			// prefixed form both give NativeStyle.Alternate.
			s_hash["dravotec6.alternate"] = NativeStyle.Alternate;
			s_hash["autumn"] = NativeStyle.Autumn;
			s_hash["schemes2.autumn"] = NativeStyle.Autumn;
			s_hash["belltown"] = NativeStyle.BellTown;
			s_hash["blackforest"] = NativeStyle.BlackForest;
			s_hash["breeze"] = NativeStyle.Breeze;
			s_hash["brownsugar"] = NativeStyle.BrownSugar;
			// Inner spaces are part of the key and only outer whitespace is trimmed, so
			// "Schemes2.Brown Sugar" matches here while "Schemes2.BrownSugar" matches no key.
			s_hash["schemes2.brown sugar"] = NativeStyle.BrownSugar;
			s_hash["cardinal"] = NativeStyle.Cardinal;
			s_hash["dravotec6"] = NativeStyle.DravoTec6;
			s_hash["dravotec6.dravotec6"] = NativeStyle.DravoTec6;
			s_hash["classic"] = NativeStyle.Classic;
			s_hash["schemes.classic"] = NativeStyle.Classic;
			s_hash["sp_classic"] = NativeStyle.SP_Classic;
			s_hash["sharepoint.classic"] = NativeStyle.SP_Classic;
			s_hash["colorful"] = NativeStyle.Colorful;
			s_hash["schemes.colorful"] = NativeStyle.Colorful;
			s_hash["citrus"] = NativeStyle.Citrus;
			s_hash["altpastels"] = NativeStyle.AltPastels;
			s_hash["darkpastels"] = NativeStyle.DarkPastels;
			s_hash["sp_defaulttheme"] = NativeStyle.SP_DefaultTheme;
			s_hash["earthtones"] = NativeStyle.Earthtones;
			s_hash["dravotec6.earthtones"] = NativeStyle.Earthtones;
			s_hash["granite"] = NativeStyle.Granite;
			s_hash["highcontrast"] = NativeStyle.HighContrast;
			s_hash["highcontrast.highcontrast"] = NativeStyle.HighContrast;
			s_hash["jet"] = NativeStyle.Jet;
			s_hash["lacquer"] = NativeStyle.Lacquer;
			s_hash["lichen"] = NativeStyle.Lichen;
			s_hash["lilacsinmist"] = NativeStyle.LilacsInMist;
			s_hash["schemes3.lilacsin mist"] = NativeStyle.LilacsInMist;
			s_hash["mesa"] = NativeStyle.Mesa;
			s_hash["mesa.mesa"] = NativeStyle.Mesa;
			s_hash["modernbusiness"] = NativeStyle.ModernBusiness;
			s_hash["dravotec6.modernbusiness"] = NativeStyle.ModernBusiness;
			s_hash["natureadventure"] = NativeStyle.NatureAdventure;
			s_hash["nature.adventure"] = NativeStyle.NatureAdventure;
			s_hash["naturesky"] = NativeStyle.NatureSky;
			s_hash["nature.sky"] = NativeStyle.NatureSky;
			s_hash["obsidian"] = NativeStyle.Obsidian;
			s_hash["oceanica"] = NativeStyle.Oceanica;
			s_hash["schemes2.oceanica"] = NativeStyle.Oceanica;
			s_hash["petal"] = NativeStyle.Petal;
			s_hash["plastic"] = NativeStyle.Plastic;
			s_hash["professional"] = NativeStyle.Professional;
			s_hash["schemes.professional"] = NativeStyle.Professional;
			s_hash["rainyday"] = NativeStyle.RainyDay;
			s_hash["schemes3.rainy day"] = NativeStyle.RainyDay;
			s_hash["reflector"] = NativeStyle.Reflector;
			s_hash["sandandsky"] = NativeStyle.SandAndSky;
			// Keys can contain symbols too, so a caller must spell this alias with the ampersand
			// and the spaces around it.
			s_hash["schemes3.sand & sky"] = NativeStyle.SandAndSky;
			s_hash["sp_simple"] = NativeStyle.SP_Simple;
			s_hash["sharepoint.simple"] = NativeStyle.SP_Simple;
			s_hash["simple"] = NativeStyle.Simple;
			s_hash["schemes.simple"] = NativeStyle.Simple;
			s_hash["slate"] = NativeStyle.Slate;
			s_hash["schemes2.slate"] = NativeStyle.Slate;
			s_hash["snowypine"] = NativeStyle.SnowyPine;
			s_hash["schemes3.snowy pine"] = NativeStyle.SnowyPine;
			s_hash["verdant"] = NativeStyle.Verdant;
			s_hash["vintage"] = NativeStyle.Vintage;
			s_hash["vivid"] = NativeStyle.Vivid;
			s_hash["wheat"] = NativeStyle.Wheat;
			s_hash["windows"] = NativeStyle.Windows;
			s_hash["dravotec6.windows"] = NativeStyle.Windows;

			// From here on each member has only a plain key and no prefixed alias.
			s_hash["dravotec7"] = NativeStyle.DravoTec7;
			s_hash["blackandblue"] = NativeStyle.BlackAndBlue;
			s_hash["blues"] = NativeStyle.Blues;
			s_hash["dravotec5"] = NativeStyle.DravoTec5;
			s_hash["grayscale"] = NativeStyle.Grayscale;
			s_hash["greens"] = NativeStyle.Greens;
			s_hash["lite"] = NativeStyle.Lite;
			s_hash["magentas"] = NativeStyle.Magentas;
			s_hash["metro"] = NativeStyle.Metro;
			s_hash["mobiledark"] = NativeStyle.MobileDark;
			s_hash["mobilelight"] = NativeStyle.MobileLight;
			s_hash["mocha"] = NativeStyle.Mocha;
			s_hash["oranges"] = NativeStyle.Oranges;
			s_hash["pastels"] = NativeStyle.Pastels;
			s_hash["purples"] = NativeStyle.Purples;
			s_hash["reds"] = NativeStyle.Reds;
			s_hash["robotdark"] = NativeStyle.RobotDark;
			s_hash["robotlight"] = NativeStyle.RobotLight;
		}

		/// <summary>
		/// Kept exactly as passed in, so Name keeps the caller's spelling and casing rather than
		/// the table key.
		/// </summary>
		string m_styleName;
		/// <summary>
		/// A boxed NativeStyle for names found in s_hash or set by the static properties or Load;
		/// null for a custom palette.
		/// </summary>
		Enum m_nativeStyle;

		/// <summary>
		/// Auto generated.
		/// </summary>
		public Palette(string styleName)
		{
			if(styleName==null)
				throw new ArgumentNullException("styleName");
			// A whitespace-only name such as "  " is rejected here, before the table is touched.
			if(styleName.Trim()==String.Empty)
				throw new ArgumentException("The style name should not be an empty string.","styleName");
			m_styleName = styleName;
			// Double-checked, so only the first callers take the lock; later constructions read
			// the filled table without locking.
			if(s_hash==null)
			{
				lock(s_lock)
				{
					if(s_hash==null)
					{
						FillHash();
					}
				}
			}
			// For example, "  Schemes2.Autumn " becomes "schemes2.autumn" and yields
			// NativeStyle.Autumn; an unknown key gives null from the Hashtable indexer.
			m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];
			if(!BuiltIn)
			{
				try
				{
					// Only names absent from the table reach the resource library; any exception
					// it raises is rethrown as ArgumentException with the original as the inner
					// exception.
					ResourceLibrary.Current.ResolveCustomStyle(this);
				}
				catch(Exception ex)
				{
					// invalid name
					throw new ArgumentException("The name of the style is not valid.","styleName",ex);
				}
			}
		}

		/// <summary>
		/// Skips validation, table lookup and resource resolution; only the static properties below
		/// call it.
		/// </summary>
		Palette(string styleName, NativeStyle nativeStyle)
		{
			m_styleName = styleName;
			m_nativeStyle = nativeStyle;
		}


		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette[] GetBuiltInStyles()
		{
			// Copies the list that StyleUtils returns for this type into a typed Palette array
			// through ToArray(Type).
			return (Palette[])StyleUtils.GetBuiltInStylesInArray(typeof(Palette)).ToArray(typeof(Palette));
		}

		/// <summary>
		/// Default style.
		/// </summary>
		public static Palette Default {get {return new Palette("Default", NativeStyle.Default);}}
		/// <summary>
		/// Each property returns a fresh value on every call, named exactly like the property, so
		/// Palette.Autumn has Name "Autumn" and is built-in without consulting s_hash.
		/// </summary>
		public static Palette Alternate {get {return new Palette("Alternate", NativeStyle.Alternate);}}
		public static Palette Autumn {get {return new Palette("Autumn", NativeStyle.Autumn);}}
		public static Palette BellTown {get {return new Palette("BellTown", NativeStyle.BellTown);}}
		public static Palette BlackForest {get {return new Palette("BlackForest", NativeStyle.BlackForest);}}
		public static Palette Breeze {get {return new Palette("Breeze", NativeStyle.Breeze);}}
		public static Palette BrownSugar {get {return new Palette("BrownSugar", NativeStyle.BrownSugar);}}
		public static Palette Cardinal {get {return new Palette("Cardinal", NativeStyle.Cardinal);}}
		/// <summary>
		/// Style from DravoTec 6.0.
		/// </summary>
		public static Palette DravoTec6 {get {return new Palette("DravoTec6", NativeStyle.DravoTec6);}}
		/// <summary>
		/// Default style from DravoTec 7.0.
		/// </summary>
		public static Palette DravoTec7 {get {return new Palette("DravoTec7", NativeStyle.DravoTec7);}}
		/// <summary>
		/// Palette.Classic and a value built from "schemes.classic" share NativeStyle.Classic but
		/// are unequal under ==, which compares only names.
		/// </summary>
		public static Palette Classic {get {return new Palette("Classic", NativeStyle.Classic);}}
		public static Palette SP_Classic {get {return new Palette("SP_Classic", NativeStyle.SP_Classic);}}
		public static Palette Colorful {get {return new Palette("Colorful", NativeStyle.Colorful);}}
		public static Palette Citrus {get {return new Palette("Citrus", NativeStyle.Citrus);}}
		public static Palette DarkPastels {get {return new Palette("DarkPastels", NativeStyle.DarkPastels);}}
		public static Palette AltPastels {get {return new Palette("AltPastels", NativeStyle.AltPastels);}}
		public static Palette SP_DefaultTheme {get {return new Palette("SP_DefaultTheme", NativeStyle.SP_DefaultTheme);}}
		public static Palette Earthtones {get {return new Palette("Earthtones", NativeStyle.Earthtones);}}
		public static Palette Granite {get {return new Palette("Granite", NativeStyle.Granite);}}
		public static Palette HighContrast {get {return new Palette("HighContrast", NativeStyle.HighContrast);}}
		public static Palette Jet {get {return new Palette("Jet", NativeStyle.Jet);}}
		public static Palette Lacquer {get {return new Palette("Lacquer", NativeStyle.Lacquer);}}
		public static Palette Lichen {get {return new Palette("Lichen", NativeStyle.Lichen);}}
		public static Palette LilacsInMist {get {return new Palette("LilacsInMist", NativeStyle.LilacsInMist);}}
		public static Palette Mesa {get {return new Palette("Mesa", NativeStyle.Mesa);}}
		public static Palette ModernBusiness {get {return new Palette("ModernBusiness", NativeStyle.ModernBusiness);}}
		public static Palette NatureAdventure {get {return new Palette("NatureAdventure", NativeStyle.NatureAdventure);}}
		public static Palette NatureSky {get {return new Palette("NatureSky", NativeStyle.NatureSky);}}
		public static Palette Obsidian {get {return new Palette("Obsidian", NativeStyle.Obsidian);}}
		public static Palette Oceanica {get {return new Palette("Oceanica", NativeStyle.Oceanica);}}
		public static Palette Petal {get {return new Palette("Petal", NativeStyle.Petal);}}
		public static Palette Plastic {get {return new Palette("Plastic", NativeStyle.Plastic);}}
		public static Palette Professional {get {return new Palette("Professional", NativeStyle.Professional);}}
		public static Palette RainyDay {get {return new Palette("RainyDay", NativeStyle.RainyDay);}}
		public static Palette Reflector {get {return new Palette("Reflector", NativeStyle.Reflector);}}
		public static Palette SandAndSky {get {return new Palette("SandAndSky", NativeStyle.SandAndSky);}}
		public static Palette SP_Simple {get {return new Palette("SP_Simple", NativeStyle.SP_Simple);}}
		public static Palette Simple {get {return new Palette("Simple", NativeStyle.Simple);}}
		public static Palette Slate {get {return new Palette("Slate", NativeStyle.Slate);}}
		public static Palette SnowyPine {get {return new Palette("SnowyPine", NativeStyle.SnowyPine);}}
		public static Palette Verdant {get {return new Palette("Verdant", NativeStyle.Verdant);}}
		public static Palette Vintage {get {return new Palette("Vintage", NativeStyle.Vintage);}}
		public static Palette Vivid {get {return new Palette("Vivid", NativeStyle.Vivid);}}
		public static Palette Wheat {get {return new Palette("Wheat", NativeStyle.Wheat);}}
		public static Palette Windows {get {return new Palette("Windows", NativeStyle.Windows);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette BlackAndBlue {get {return new Palette("BlackAndBlue", NativeStyle.BlackAndBlue);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Blues {get {return new Palette("Blues", NativeStyle.Blues);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette DravoTec5 {get {return new Palette("DravoTec5", NativeStyle.DravoTec5);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Grayscale {get {return new Palette("Grayscale", NativeStyle.Grayscale);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Greens {get {return new Palette("Greens", NativeStyle.Greens);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Lite {get {return new Palette("Lite", NativeStyle.Lite);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Magentas {get {return new Palette("Magentas", NativeStyle.Magentas);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Metro {get {return new Palette("Metro", NativeStyle.Metro);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette MobileDark {get {return new Palette("MobileDark", NativeStyle.MobileDark);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette MobileLight {get {return new Palette("MobileLight", NativeStyle.MobileLight);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Mocha {get {return new Palette("Mocha", NativeStyle.Mocha);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Oranges {get {return new Palette("Oranges", NativeStyle.Oranges);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Pastels {get {return new Palette("Pastels", NativeStyle.Pastels);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Purples {get {return new Palette("Purples", NativeStyle.Purples);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette Reds {get {return new Palette("Reds", NativeStyle.Reds);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette RobotDark {get {return new Palette("RobotDark", NativeStyle.RobotDark);}}
		/// <summary>
		/// Auto generated.
		/// </summary>
		public static Palette RobotLight {get {return new Palette("RobotLight", NativeStyle.RobotLight);}}

		private void UpdateDefaultStyle()
		{
			// if used without resource property
			if(m_styleName==null)
			{
				// The result is discarded; constructing it makes sure s_hash is built before the
				// loop below enumerates it.
				new Palette("Default");
				m_nativeStyle = NativeStyle.Default;
				// Only the key "default" maps to NativeStyle.Default, so the name becomes
				// lowercase "default", which is unequal under == to Palette.Default, named
				// "Default".
				foreach(DictionaryEntry de in s_hash)
				{
					if((NativeStyle)de.Value==NativeStyle.Default)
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
				// On a default-initialized value this writes the default palette into the value's
				// own fields before the name is returned.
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
		public static bool operator == (Palette lhs, Palette rhs)
		{
			// Ordinal, case-sensitive comparison of names only; the native values play no part.
			return (lhs.Name==rhs.Name);
		}

		/// <summary>
		/// Auto generated.
		/// </summary>
		public static bool operator !=(Palette lhs, Palette rhs)
		{
			return !(lhs==rhs);
		}

		/// <summary>
		/// Auto generated.
		/// </summary>
		void IPersistable.Load(IPersistReader reader)
		{
			bool isBuiltIn;
			// The cast stores a boxed NativeStyle, so BuiltIn is true after loading; the name is
			// read next, in the same order in which Save writes the two entries.
			m_nativeStyle = (Palette.NativeStyle)reader.ReadEnum("NativeStyle",typeof(Palette.NativeStyle),out isBuiltIn);
			reader.Read("Name",ref m_styleName);
		}

		/// <summary>
		/// Auto generated.
		/// </summary>
		void IPersistable.Save(IPersistWriter writer)
		{
			UpdateDefaultStyle();
			// A custom palette, whose native value is null, is saved under Default's number
			// together with its own name, so Load brings it back as built-in Default with the
			// custom name.
			writer.WriteEnum("NativeStyle",m_nativeStyle==null ? (ulong)Palette.NativeStyle.Default : (ulong)(Palette.NativeStyle)m_nativeStyle,typeof(Palette.NativeStyle));
			writer.Write("Name",m_styleName);
		}

		/// <summary>
		/// Returns a hash code for this object.
		/// </summary>
		public override int GetHashCode()
		{
			// Hashes the same Name string that Equals and == compare, so values that are equal
			// hash alike.
			return Name.GetHashCode();
		}

		/// <summary>
		/// Converts <see cref="Palette"/> to string.
		/// </summary>
		public static explicit operator String(Palette style)
		{
			return style.Name;
		}

		/// <summary>
		/// Converts string to Palette. The string should be a valid name.
		/// </summary>
		public static implicit operator Palette(String styleName)
		{
			// Goes through the validating constructor, so assigning null throws
			// ArgumentNullException and an unresolvable name throws ArgumentException.
			return new Palette(styleName);
		}

		/// <summary>
		/// Auto generated.
		/// </summary>
		public override bool Equals(object obj)
		{
			// A string argument is compared with Name exactly; null or any other type gives false.
			if(obj is String)
				return this.Name==(String)obj;
			else if(obj is Palette)
				return this.Name==((Palette)obj).Name;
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
			// Palette arguments are ordered by name with String.CompareTo, which is
			// culture-sensitive. Other arguments go to String.CompareTo(object), which returns a
			// positive value for null and throws ArgumentException for a non-string.
			if(obj is Palette)
				return Name.CompareTo(((Palette)obj).Name);
			else
				return Name.CompareTo(obj);
		}
	}
}
