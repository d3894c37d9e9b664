using System;
using System.Drawing;
using System.Reflection;
using System.IO;
using System.Text;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;

using SysaVo.WinForms.Internal;

using DravoTec.WinForms.Gauge.Designer;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// GaugeFont is a wrapper class around System.Drawing.Font class provided by Windows.Forms.
	/// GaugeFont can be cloned, copied from other instance or just have some properties changed. 
	/// Its size is set either in terms of GaugeFontSize or as a fixed size in points.
	/// </summary>
	[TypeConverter(typeof(GaugeFontTypeConverter))]
	public sealed class GaugeFont : IDisposable, ICloneable, IPersistable, IPropertyManagerContainer
	{
		/// <summary>
		/// Constructor to create new instance of GaugeFont
		/// </summary>
		/// <param name="fontFamilyName">The name of font family</param>
		/// <param name="size">The size to be set in terms of GaugeFontSize</param>
		/// <param name="style">The combination of font styles</param>
		public GaugeFont(string fontFamilyName, GaugeFontSize size, FontStyle style)
		{
			FontFamily fontFamily = null;
			try
			{
				// new FontFamily throws ArgumentException for a name that is not installed. The
				// font then falls back to the generic sans-serif family instead of failing; the
				// two constructors below do the same.
				fontFamily = new FontFamily(fontFamilyName);
			}
			catch (ArgumentException)
			{
				fontFamily = s_defaultFamily;
			}
			InitFont(fontFamily, size, style);
		}

		/// <summary>
		/// Constructor to create new instance of GaugeFont
		/// </summary>
		/// <param name="fontFamilyName">The name of font family</param>
		/// <param name="size">The size to be set in terms of GaugeFontSize</param>
		/// <param name="fixedSize">The fixed size to be set when size is Fixed</param>
		/// <param name="style">The combination of font styles</param>
		public GaugeFont(string fontFamilyName, GaugeFontSize size, float fixedSize, FontStyle style)
		{
			FontFamily fontFamily = null;
			try
			{
				fontFamily = new FontFamily(fontFamilyName);
			}
			catch (ArgumentException)
			{
				fontFamily = s_defaultFamily;
			}
			InitFont(fontFamily, size, style);
			// This is set after InitFont so the point size is recorded alongside Size and
			// FontStyle. It only affects drawing when Size is Fixed.
			FixedSize = fixedSize;
		}

		/// <summary>
		/// Constructor to create new instance of GaugeFont
		/// </summary>
		/// <param name="fontFamilyName">The name of font family</param>
		/// <param name="fixedSize">The fixed size to be set</param>
		/// <param name="style">The combination of font styles</param>
		public GaugeFont(string fontFamilyName, float fixedSize, FontStyle style)
		{
			FontFamily fontFamily = null;
			try
			{
				fontFamily = new FontFamily(fontFamilyName);
			}
			catch (ArgumentException)
			{
				fontFamily = s_defaultFamily;
			}
			InitFont(fontFamily, GaugeFontSize.Fixed, style);
			FixedSize = fixedSize;
		}

		/// <summary>
		/// Constructor to create new instance of GaugeFont which is based on the existing font
		/// and has some properties overriden by requested ones.
		/// </summary>
		/// <param name="font">The original font object</param>
		/// <param name="size">The requested size to be set</param>
		public GaugeFont(GaugeFont font, GaugeFontSize size) : this(font == null ? null : font.FontFamily, size, font.FontStyle) { }

		/// <summary>
		/// Constructor to create new instance of GaugeFont with specified paramters: FontFamily, Size, Style
		/// </summary>
		/// <param name="fontFamily">The font family to be used when retrieving native Font</param>
		/// <param name="size">The size to be set in terms of GaugeFontSize</param>
		/// <param name="style">The combination of font styles</param>
		public GaugeFont(FontFamily fontFamily, GaugeFontSize size, FontStyle style)
		{
			InitFont(fontFamily, size, style);
		}

		/// <summary>
		/// Constructor to create new instance of GaugeFont with default parameters: GenericSansSerif, Medium, Regular
		/// </summary>
		public GaugeFont() : this(s_defaultFamily, GaugeFontSize.Medium, FontStyle.Regular)
		{
		}

		/// <summary>
		/// Constructor to create new instance of GaugeFont with specified parameters: FontFamily, Size in points, Style
		/// </summary>
		/// <param name="fontFamily">The font family to be used when retrieving native Font</param>
		/// <param name="sizeInPoint">The size to be set in points</param>
		/// <param name="style">The combination of font styles</param>
		public GaugeFont(FontFamily fontFamily, float sizeInPoint, FontStyle style)
		{
			InitFont(fontFamily, GaugeFontSize.Fixed, style);
			FixedSize = sizeInPoint;
		}

		internal bool IsDefault
		{
			get
			{
				// This is a reference comparison. It is true only when the shared s_defaultFamily
				// instance is in use, as with the parameterless constructor or the unknown-name
				// fallback. Another FontFamily object with the same name does not count.
				return (object)m_fontFamily == s_defaultFamily
					&& Size == GaugeFontSize.Medium && FontStyle == FontStyle.Regular;
			}
		}

		private void InitFont(FontFamily fontFamily, GaugeFontSize size, FontStyle style)
		{
			// Zero and negative GaugeFontSize values are rejected, so every size passed here,
			// Fixed included, must be positive. Both checks run before any field is assigned, so a
			// throw leaves nothing half set.
			if (size <= 0)
			{
				throw new ArgumentException("The size of the font should be greater than zero.");
			}
			if (fontFamily == null)
			{
				throw new ArgumentNullException("fontFamily");
			}
			// The family goes straight to the field, so Name is not marked as set. Size and
			// FontStyle go through their setters and are recorded in the property manager.
			m_fontFamily = fontFamily;
			FontStyle = style;
			Size = size;
		}

		/// <summary>
		/// Frees resources
		/// </summary>
		public void Dispose()
		{
			// Only the cached drawing font is released. The family is left alone because it may be
			// the static default shared by all instances. The next GdiFont access builds a new
			// Font, so the object stays usable.
			if (m_gdiFont != null)
			{
				m_gdiFont.Dispose();
				m_gdiFont = null;
			}
		}

		/// <summary>
		/// Returns a string representation of the font
		/// </summary>
		/// <returns>The string representation of the font</returns>
		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();
			sb.Append(m_fontFamily.Name);
			sb.Append(", ");
			sb.Append(m_size.ToString());
			// Add style options.
			if (m_fontStyle != FontStyle.Regular || m_fixedSize != c_defaultFixedSize)
			{
				sb.Append(", style=");
				bool fFirst = false;
				if (m_fixedSize != c_defaultFixedSize)
				{
					sb.Append("Regular");
					fFirst = true;
				}
				if ((m_fontStyle & FontStyle.Bold) == FontStyle.Bold)
				{
					if (fFirst)
					{
						sb.Append(", ");
					}
					sb.Append("Bold");
					fFirst = true;
				}
				if ((m_fontStyle & FontStyle.Italic) == FontStyle.Italic)
				{
					if (fFirst)
					{
						sb.Append(", ");
					}
					sb.Append("Italic");
					fFirst = true;
				}
				if ((m_fontStyle & FontStyle.Strikeout) == FontStyle.Strikeout)
				{
					if (fFirst)
					{
						sb.Append(", ");
					}
					sb.Append("Strikeout");
					fFirst = true;
				}
				if ((m_fontStyle & FontStyle.Underline) == FontStyle.Underline)
				{
					if (fFirst)
					{
						sb.Append(", ");
					}
					sb.Append("Underline");
				}
			}
			if (m_fixedSize != c_defaultFixedSize)
			{
				sb.Append(", ");
				sb.Append(m_fixedSize.ToString());
			}
			return sb.ToString();
		}

		/// <summary>
		/// Returns a hash code for the font
		/// </summary>
		/// <returns>The hash code of the font family</returns>
		public override int GetHashCode()
		{
			// Only the family feeds the hash, so fonts that differ just in size or style share a
			// hash code.
			return m_fontFamily.GetHashCode();
		}

		/// <summary>
		/// Checks for semantic equality.
		/// </summary>
		/// <param name="obj">The object to compare with.</param>
		public override bool Equals(object obj)
		{
			if (!(obj is GaugeFont))
				return false;
			return this == (GaugeFont)obj;
		}

		/// <summary>
		/// Determines whether two objects are semantically equal (for user semantics)
		/// </summary>
		/// <param name="lhs">The left-hand object.</param>
		/// <param name="rhs">The right-hand object.</param>
		/// <returns><i>TRUE</i> if objects are equal, otherwise <i>FALSE</i>.
		/// </returns>
		public static bool operator ==(GaugeFont lhs, GaugeFont rhs)
		{
			// The reference check comes first, and the casts to object keep these tests from
			// recursing into this operator.
			if ((object)lhs == (object)rhs)
			{
				return true;
			}
			if ((object)lhs == null || (object)rhs == null)
			{
				return false;
			}

			// Only the family name, Size and FontStyle take part. FixedSize does not, so two Fixed
			// fonts of different point sizes compare equal. Names compare case-sensitively.
			return lhs.FontFamily.Name == rhs.FontFamily.Name && lhs.Size == rhs.Size
				&& lhs.FontStyle == rhs.FontStyle;
		}

		/// <summary>
		/// Determines whether two objects are semantically non-equal (for user semantics)
		/// </summary>
		/// <param name="lhs">The left-hand object.</param>
		/// <param name="rhs">The right-hand object.</param>
		/// <returns><i>TRUE</i> if objects are not equal, otherwise <i>FALSE</i>.
		/// </returns>
		public static bool operator !=(GaugeFont lhs, GaugeFont rhs)
		{
			return !(lhs == rhs);
		}

		/// <summary>
		/// Creates a copy of the object.
		/// </summary>
		/// <returns>A copy of the object</returns>
		public object Clone()
		{
			// The copy is built from the family name, so a family that is not installed comes back
			// as the default family. The copy gets its own cached drawing font and records Size,
			// FixedSize and FontStyle as set.
			return new GaugeFont(Name, Size, FixedSize, FontStyle);
		}

		/// <summary>
		/// Gets the value of Family property
		/// </summary>
		[Browsable(false)]
		public FontFamily FontFamily { get { return m_fontFamily; } }

		string FontFamilyString
		{
			get
			{
				return m_fontFamily.Name;
			}
			set
			{
				// Load uses this setter. It replaces the family without touching the cached
				// drawing font or the set state of Name.
				try
				{
					m_fontFamily = new FontFamily(value);
				}
				catch (ArgumentException)
				{
					m_fontFamily = s_defaultFamily;
				}
			}
		}

		/// <summary>
		/// Gets the name of the font family
		/// </summary>
		[EldevexDescription("GaugeFont.Name")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[TypeConverter(typeof(FontConverter.FontNameConverter))]
		[NotifyParentProperty(true)]
		public string Name { get { return FontFamily.Name; }
			internal set
			{
				m_name = Properties.Set(value, PropertyIndex.Name);
				// The family is rebuilt from the name. An unknown name throws here, unlike the
				// string constructors, which fall back.
				m_fontFamily = new FontFamily(m_name);
			}
		}
		/// <summary>
		/// Gets the Size property
		/// </summary>
		[NotifyParentProperty(true)]
		[DefaultValue(c_defaultFontSize)]
		[EldevexDescription("GaugeFont.Size")]
		[TypeConverter(typeof(GaugeFontSizeTypeConverter))]
		public GaugeFontSize Size { get { return m_size; }
			set
			{
				m_size = Properties.Set(value, PropertyIndex.Size);
			}
		}

		/// <summary>
		/// Gets the FixedSize property
		/// </summary>
		[Browsable(false)]
		[NotifyParentProperty(true)]
		[EldevexDescription("GaugeFont.FixedSize")]
		[DefaultValue(c_defaultFixedSize)]
		public float FixedSize
		{
			get
			{
				return m_fixedSize;
			}
			set
			{
				m_fixedSize = Properties.Set(value, PropertyIndex.FixedSize);
			}
		}

		/// <summary>
		/// Gets the style property
		/// </summary>
		[DefaultValue(c_defaultFontStyle)]
		[Browsable(false)]
		public FontStyle FontStyle
		{
			get { return m_fontStyle; }
			set
			{
				m_fontStyle = Properties.Set(value, PropertyIndex.FontStyle);
			}
		}

		[Browsable(false)]
		[Obsolete("Property Style is obsolete. Use FontStyle instead.")]
		public FontStyle Style { get { return FontStyle; } set { FontStyle = value; } }
		/// <summary>
		/// The designer finds ShouldSerialize methods by name through reflection, so this name must
		/// stay. Returning false keeps the obsolete Style out of generated code; FontStyle carries
		/// the value.
		/// </summary>
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeStyle()
		{
			return false;
		}
		/// <summary>
		/// Gets the Bold property shortcut for FontStyle.Bold.
		/// </summary>
		/// <value>
		/// TRUE if this <see cref="GaugeFont"/> allows Bold font style.
		/// </value>
		[EldevexDescription("GaugeFont.Bold")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[NotifyParentProperty(true)]
		public bool Bold { get { return (FontStyle & FontStyle.Bold) == FontStyle.Bold; } }

		/// <summary>
		/// Gets the Italic property shortcut for FontStyle.Italic.
		/// </summary>
		/// <value>
		/// TRUE if this <see cref="GaugeFont"/> allows Italic font style.
		/// </value>
		[NotifyParentProperty(true)]
		[EldevexDescription("GaugeFont.Italic")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool Italic { get { return (FontStyle & FontStyle.Italic) == FontStyle.Italic; } }

		/// <summary>
		/// Gets the Underline property shortcut for FontStyle.Underline.
		/// </summary>
		/// <value>
		/// TRUE if this <see cref="GaugeFont"/> allows Underline font style.
		/// </value>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[EldevexDescription("GaugeFont.Underline")]
		[NotifyParentProperty(true)]
		public bool Underline { get { return (FontStyle & FontStyle.Underline) == FontStyle.Underline; } }
		/// <summary>
		/// Gets the Strikeout property shortcut for FontStyle.Strikeout.
		/// </summary>
		/// <value>
		/// TRUE if this <see cref="GaugeFont"/> allows Strikeout font style.
		/// </value>
		[EldevexDescription("GaugeFont.Strikeout")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[NotifyParentProperty(true)]
		public bool Strikeout { get { return (FontStyle & FontStyle.Strikeout) == FontStyle.Strikeout; } }

		/// <summary>
		/// When the family lacks the requested style, candidates are tried in the order Regular,
		/// Bold, Bold|Italic, Italic. Regular is zero and always passes the mask test, so any
		/// available row other than Bold|Italic ends the search at once. The Bold|Italic row is
		/// taken, but the Italic row can still replace it when neither Bold nor Italic was
		/// requested. Underline and Strikeout are dropped on fallback. If no candidate is
		/// available, the requested style is returned unchanged. Example: a family offering only
		/// Bold and Italic, asked for Bold|Underline, gives Bold.
		/// </summary>
		FontStyle GetSupportedStyle()
		{
			FontStyle fontStyle = m_fontStyle;
			if (!m_fontFamily.IsStyleAvailable(fontStyle))
			{
				FontStyle[,] FontStyles = new FontStyle[4, 2]            // has to be Bold>Italic
					{ {FontStyle.Regular,FontStyle.Regular},{FontStyle.Bold,FontStyle.Regular},
						{FontStyle.Bold,FontStyle.Italic},{FontStyle.Regular,FontStyle.Italic} };
				int i;
				for (i = 0; i < FontStyles.GetLength(0); i++)
				{
					FontStyle newStyle = FontStyles[i, 0];
					newStyle = newStyle | FontStyles[i, 1];
					if (m_fontFamily.IsStyleAvailable(newStyle))
					{
						fontStyle = newStyle;
						if ((m_fontStyle & FontStyles[i, 0]) == FontStyles[i, 0] ||
							(m_fontStyle & FontStyles[i, 1]) == FontStyles[i, 1])
							break;
					}
				}
			}
			return fontStyle;
		}

		/// <summary>
		/// The drawing font is built on first access and then cached. Later changes to Size,
		/// FixedSize, FontStyle or Name do not rebuild it; only Dispose clears the cache. Sizes are
		/// in world units. A relative size is the enum value divided by 22, so a value of 44 gives
		/// 2.0. A fixed size is points times 1.33, so 12 pt gives 15.96.
		/// </summary>
		internal Font GdiFont
		{
			get
			{
				if (m_gdiFont == null)
				{
					if (Size != GaugeFontSize.Fixed)
					{
						m_gdiFont = new Font(m_fontFamily, (float)Size / 22.0f, GetSupportedStyle(), GraphicsUnit.World);
					}
					else
					{
						m_gdiFont = new Font(m_fontFamily, FixedSize * 1.33f, GetSupportedStyle(), GraphicsUnit.World);
					}
				}
				return m_gdiFont;
			}
		}

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		/// <summary>
		/// Called when state of the font needs to be saved (before changing it)
		/// </summary>
		/// <param name="savedPropertyManagers">The stream to save states into</param>
		/// <param name="level">Depth of hierarchy of applied PropertyManager</param>
		/// <param name="index">Number of the most nested PropertyManager </param>
		/// <param name="reverseOperations">True when "momentary" state or presentation name active</param>
		/// <param name="isAnyPropertySet">to propagate up the hierarchy</param>
		/// <param name="isAnyPropertyDirty">to propagate up the hierarchy</param>
		private void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index,
			bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Nothing is nested below a font, since GetPropertyManagerContainers returns null. The
			// set and dirty flags reported therefore come from this font's own properties;
			// reverseOperations is not used.
			Properties.SaveState(savedPropertyManagers, level, index);
			isAnyPropertySet = Properties.IsAnySet;
			isAnyPropertyDirty = Properties.IsAnyDirty;
		}

		void IPropertyManagerContainer.ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index,
			bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
		}


		/// <summary>
		/// Called when state of the font needs to be restored
		/// </summary>
		/// <param name="savedPropertyManagers">The stream to restore states from</param>
		/// <param name="level">Depth of hierarchy of applied PropertyManager</param>
		/// <param name="index">Number of the most nested PropertyManager </param>
		/// <param name="reverseOperations">True when a reverse transition is performed</param>
		private void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index,
			bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
		}

		void IPropertyManagerContainer.RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index,
			bool reverseOperations)
		{
			RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
		}

		private void ResetDirty()
		{
			Properties.ResetDirty();
		}

		void IPropertyManagerContainer.ResetDirty()
		{
			ResetDirty();
		}

		private void MakeSetDirty()
		{
			Properties.MakeSetDirty();
		}

		void IPropertyManagerContainer.MakeSetDirty()
		{
			MakeSetDirty();
		}

		void IPersistable.Save(IPersistWriter writer)
		{
			Save(writer);
		}

		private void Save(IPersistWriter writer)
		{
			#region Standard Optimization Code
			bool substitute = false;
			if (substitute)
			{
				return;
			}
			#endregion

			// Self-savable properties go first. The ones below are written by hand in the same
			// order Load reads them: Name, Size, FixedSize, FontStyle, FontFamilyString.
			Properties.Save(writer);

			// save properties these are not self-savable.
			PersistableStyle chartPersistStyle = writer.Style;

			if (Properties.ShouldSerialize(writer, PropertyIndex.Name))
			{	
				writer.Write("Name", m_name);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.Size))
			{
				writer.WriteEnum("Size", (ulong)m_size,
					typeof(GaugeFontSize));
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.FixedSize))
			{
				writer.Write("FixedSize", m_fixedSize);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.FontStyle))
			{
				writer.WriteEnum("FontStyle", (ulong)m_fontStyle,
					typeof(FontStyle));
			}
			// This is written on every save, set or not, so Load always has a family name to
			// rebuild from.
			writer.Write("FontFamilyString", FontFamilyString);
		}

		void IPersistable.Load(IPersistReader reader)
		{
			Load(reader);
		}

		private void Load(IPersistReader reader)
		{
			#region Standard Optimization Code
			bool substitute = false;
			if (substitute)
			{
				return;
			}
			#endregion

			Properties.Load(reader);

			// load properties these are not self-savable.
			PersistableStyle chartPersistStyle = reader.Style;

			// persist saving optimization: save key properties only if they are different from defaults...
			bool notStored = (reader.Style & PersistableStyle.CompleteHierarchy) == 0;

			// Unless the reader holds the complete hierarchy, the writer skipped values left at
			// their default. Any value not read is therefore reset to its default, rather than
			// keeping what this instance held before loading.
			bool read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Name))
			{
				string temp0 = null;
				// Only m_name is updated here; the family itself is taken from FontFamilyString
				// further down.
				if ((read = reader.Read("Name", ref temp0)))
					m_name = Properties.Set(temp0, PropertyIndex.Name);
			}
			if (notStored && !read)
				ResetName();
			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Size))
			{
				GaugeFontSize temp1 = (GaugeFontSize)reader.ReadEnum("Size",
					typeof(GaugeFontSize), out read);
				if (read)
					m_size = Properties.Set(temp1, PropertyIndex.Size);
			}
			if (notStored && !read)
				ResetSize();
			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.FixedSize))
			{
				float temp1 = 0;
				if ((read = reader.Read("FixedSize", ref temp1)))
					m_fixedSize = Properties.Set(temp1, PropertyIndex.FixedSize);
			}
			if (notStored && !read)
				ResetFixedSize();
			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.FontStyle))
			{
				FontStyle temp1 = (FontStyle)reader.ReadEnum("FontStyle",
					typeof(FontStyle), out read);
				if (read)
					m_fontStyle = Properties.Set(temp1, PropertyIndex.FontStyle);
			}
			if (notStored && !read)
				ResetFontStyle();
			read = false;
			// FontFamilyString is read last, so the family comes from this entry and not from
			// Name.
			if (Properties.ShouldSerialize(reader, PropertyIndex.FontFamilyString))
			{
				string temp0 = null;
				if ((read = reader.Read("FontFamilyString", ref temp0)))
					FontFamilyString = temp0;
			}
			if (notStored && !read)
				FontFamilyString = null;
		}
		/// <summary>
		/// The designer looks these up by name through reflection, and only explicitly set values
		/// are serialized.
		/// </summary>
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeName()
		{
			return Properties.IsSet(PropertyIndex.Name);
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetName()
		{
			m_name = Properties.Reset(PropertyIndex.Name, (string)null);
		}
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeSize()
		{
			return Properties.IsSet(PropertyIndex.Size);
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetSize()
		{
			m_size = Properties.Reset(PropertyIndex.Size, c_defaultFontSize);
		}
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeFixedSize()
		{
			return Properties.IsSet(PropertyIndex.FixedSize);
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetFixedSize()
		{
			m_fixedSize = Properties.Reset(PropertyIndex.FixedSize, c_defaultFixedSize);
		}
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeFontStyle()
		{
			return Properties.IsSet(PropertyIndex.FontStyle);
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetFontStyle()
		{
			m_fontStyle = Properties.Reset(PropertyIndex.FontStyle, c_defaultFontStyle);
		}

		// Constants
		private const FontStyle c_defaultFontStyle = FontStyle.Regular;
		private const GaugeFontSize c_defaultFontSize = GaugeFontSize.Medium;
		private const float c_defaultFixedSize = 12.0f;
		/// <summary>
		/// The order must match the PropertyIndex constants, which index into this array.
		/// </summary>
		static string[] PropertyNames = new string[]
		{
			"Name",
			"Size",
			"FixedSize",
			"FontStyle",
			"FontFamilyString",
		};
		/// <summary>
		/// This is one shared instance, and IsDefault compares against it by reference.
		/// </summary>
		private static FontFamily s_defaultFamily = FontFamily.GenericSansSerif;

		// Private members
		private FontFamily m_fontFamily;
		private GaugeFontSize m_size;
		/// <summary>
		/// This starts at the default so FixedSize agrees with its DefaultValue before anything is
		/// set.
		/// </summary>
		private float m_fixedSize = c_defaultFixedSize;
		private FontStyle m_fontStyle;

		private string m_name;

		// internally created and cached Font object
		private Font m_gdiFont;

		/// <summary>
		/// This must stay below PropertyNames and s_defaultFamily. Static fields initialize in
		/// textual order, and the constructor uses both.
		/// </summary>
		public static GaugeFont DefaultFont = new GaugeFont();

		PropertyManager Properties =
			new PropertyManager(PropertyNames, new int[] {PropertyIndex.FontFamilyString});
		static class PropertyIndex
		{
			public const int Name = 0;
			public const int Size = 1;
			public const int FixedSize = 2;
			public const int FontStyle = 3;
			public const int FontFamilyString = 4;
		}

	}
}
