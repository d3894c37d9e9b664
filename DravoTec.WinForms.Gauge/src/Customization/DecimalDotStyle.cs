namespace DravoTec.WinForms.Gauge.Customization {
  using DravoTec.WinForms.Gauge.Primitives;
  using SysaVo.WinForms.Internal;
  using System;
  using System.Collections;
  using System.ComponentModel;
  using System.Diagnostics.CodeAnalysis;

  #region DecimalDotStyle
  /// <summary>
  /// Specifies the style of the displayed decimal dot.
  /// </summary>
  [TypeConverter(typeof(DecimalDotStyleTypeConverter))]
  public struct DecimalDotStyle : IStyle, IComparable, IPersistable {
    #region NativeStyle
    /// <summary>
    /// Circle must stay first: default instances resolve to the entry whose value is 0, and Save
    /// writes these values as numbers, so reordering changes what saved charts load as.
    /// </summary>
    internal enum NativeStyle {
      Circle,
      Square,
      CircleItalic,
      SquareItalic
    }
    #endregion

    private string m_styleName;
    /// <summary>
    /// Holds a boxed NativeStyle for built-in styles and null for custom ones; BuiltIn tests only
    /// this field.
    /// </summary>
    private Enum m_nativeStyle;
    #region s_lock, s_hash
    private static Hashtable s_hash = null;
    private static object s_lock = new object();
    #endregion

    #region private static void FillHash()
    /// <summary>
    /// Fills the hash table with the specified enumeration values.
    /// </summary>
    private static void FillHash() {
      s_hash = new Hashtable();
      s_hash["circle"] = NativeStyle.Circle;
      s_hash["square"] = NativeStyle.Square;
      s_hash["circleitalic"] = NativeStyle.CircleItalic;
      s_hash["squareitalic"] = NativeStyle.SquareItalic;
    }
    #endregion private static void FillHash()

    #region public DecimalDotStyle(string styleName)
    /// <summary>
    /// Initializes a new instance of the <see cref="DecimalDotStyle"/> structure with the
    /// specified style.
    /// </summary>
    /// <param name="styleName">The name of the decimal dot style to assign.</param>
    /// <exception cref="System.ArgumentNullException">styleName is a null reference.</exception>
    /// <exception cref="System.ArgumentException">styleName is an empty string or represents an invalid decimal dot style.</exception>
    public DecimalDotStyle(string styleName) {
      if (styleName == null)
        throw new ArgumentNullException("styleName");
      // Whitespace-only names are rejected here too, because the lookup below trims them.
      if (styleName.Trim() == String.Empty)
        throw new ArgumentException("The style name should not be an empty string.", "styleName");

      // The name is kept as given, so Name, equality and hashing see the caller's spelling and
      // spacing, such as "circle " or "CIRCLE".
      m_styleName = styleName;
      // The second null check inside the lock keeps FillHash from running twice when threads race
      // on first use.
      if (s_hash == null) {
        lock (s_lock) {
          if (s_hash == null)
            FillHash();
        }
      }
      // The lookup is trimmed and lower-cased, so "  Square " finds Square. An unknown key returns
      // null from the Hashtable, which leaves the style non-built-in.
      m_nativeStyle = (Enum)s_hash[m_styleName.Trim().ToLowerInvariant()];
      // Names that are not built in must be resolvable by the resource library; any failure it
      // reports comes back as an ArgumentException with the original as inner exception.
      if (!BuiltIn) {
        try {
          ResourceLibrary.Current.ResolveCustomStyle(this);
        }
        catch (Exception exc) {
          throw new ArgumentException("The name of the style is not valid.", "styleName", exc);
        }
      }
    }
    #endregion

    #region private DecimalDotStyle(string styleName, NativeStyle nativeStyle)
    /// <summary>
    /// Private constructor that initializes a new instance of the
    /// <see cref="DecimalDotStyle"/> structure with the specified style.
    /// </summary>
    /// <param name="styleName">The name of the decimal dot style to assign.</param>
    /// <param name="nativeStyle">The <see cref="NativeStyle"/> instance to set.</param>
    private DecimalDotStyle(string styleName, NativeStyle nativeStyle) {
      // This constructor skips the lookup and the resource library, so the static properties never
      // throw and always yield built-in styles.
      m_styleName = styleName;
      m_nativeStyle = nativeStyle;
    }
    #endregion

    #region public static DecimalDotStyle[] GetBuiltInStyles()
    /// <summary>
    /// Gets an array of built-in decimal dot styles.
    /// </summary>
    /// <returns>The array of built-in decimal dot styles.</returns>
    public static DecimalDotStyle[] GetBuiltInStyles() {
      ArrayList builtInStyles = StyleUtils.GetBuiltInStylesInArray(typeof(DecimalDotStyle));
      return (DecimalDotStyle[])builtInStyles.ToArray(typeof(DecimalDotStyle));
    }

    #endregion

    #region Static Properties

    #region public static DecimalDotStyle Circle {get;}
    /// <summary>
    /// Gets a <see cref="DecimalDotStyle"/> set to Circle.
    /// </summary>
    public static DecimalDotStyle Circle { get { return new DecimalDotStyle("Circle", NativeStyle.Circle); } }
    #endregion

    #region public static DecimalDotStyle Square {get;}
    /// <summary>
    /// Gets a <see cref="DecimalDotStyle"/> set to Square.
    /// </summary>
    public static DecimalDotStyle Square { get { return new DecimalDotStyle("Square", NativeStyle.Square); } }
    #endregion

    #region public static DecimalDotStyle CircleItalic {get;}
    /// <summary>
    /// Gets a <see cref="DecimalDotStyle"/> set to CircleItalic.
    /// </summary>
    public static DecimalDotStyle CircleItalic { get { return new DecimalDotStyle("CircleItalic", NativeStyle.CircleItalic); } }
    #endregion

    #region public static DecimalDotStyle SquareItalic {get;}
    /// <summary>
    /// Gets a <see cref="DecimalDotStyle"/> set to SquareItalic.
    /// </summary>
    public static DecimalDotStyle SquareItalic { get { return new DecimalDotStyle("SquareItalic", NativeStyle.SquareItalic); } }
    #endregion

    #endregion

    /// <summary>
    /// A default struct has a null name. Constructing a throwaway style fills the hash before it is
    /// enumerated, and the key mapped to value 0 becomes the name, so the result is "circle" in
    /// lower case.
    /// </summary>
    private void UpdateDefaultStyle() {
      if (m_styleName == null) {
        DecimalDotStyle dummyStyle = new DecimalDotStyle("Circle");
        m_nativeStyle = NativeStyle.Circle;
        foreach (DictionaryEntry entry in s_hash) {
          if ((NativeStyle)entry.Value == 0) {
            m_styleName = (string)entry.Key;
            break;
          }
        }
      }
    }

    #region public string Name {get;}
    /// <summary>
    /// Gets the name of the style.
    /// </summary>
    public string Name { get { UpdateDefaultStyle(); return m_styleName; } }
    #endregion

    /// <summary>
    /// Built-in and default instances return a boxed NativeStyle; custom styles return null.
    /// </summary>
    Enum IStyle.NativeStyleValue { get { UpdateDefaultStyle(); return m_nativeStyle; } }

    #region public bool BuiltIn {get;}
    /// <summary>
    /// Gets a value indicating whether the style is built-in.
    /// </summary>
    public bool BuiltIn { get { return m_nativeStyle != null; } }
    #endregion

    #region public static bool operator == (DecimalDotStyle lhs, DecimalDotStyle rhs)
    /// <summary>
    /// Determines whether two <see cref="DecimalDotStyle"/> instances are equal.
    /// </summary>
    /// <param name="lhs">The first <see cref="DecimalDotStyle"/> instance.</param>
    /// <param name="rhs">The second <see cref="DecimalDotStyle"/> instance.</param>
    /// <returns>True if the two <see cref="DecimalDotStyle"/> instances are equal; otherwise false.</returns>
    public static bool operator == (DecimalDotStyle lhs, DecimalDotStyle rhs) {
      // Names are compared ordinally and case-sensitively, so "circle" and "Circle" are unequal
      // even though both map to Circle.
      return lhs.Name == rhs.Name;
    }
    #endregion

    #region public static bool operator != (DecimalDotStyle lhs, DecimalDotStyle rhs)
    /// <summary>
    /// Determines whether two <see cref="DecimalDotStyle"/> instances are not equal.
    /// </summary>
    /// <param name="lhs">The first <see cref="DecimalDotStyle"/> instance.</param>
    /// <param name="rhs">The second <see cref="DecimalDotStyle"/> instance.</param>
    /// <returns>True if the two <see cref="DecimalDotStyle"/> instances are not equal; otherwise false.</returns>
    public static bool operator != (DecimalDotStyle lhs, DecimalDotStyle rhs) { return !(lhs == rhs); }
    #endregion

    /// <summary>
    /// The keys "NativeStyle" and "Name" must match those written by Save.
    /// </summary>
    void IPersistable.Load(IPersistReader reader) {
      bool modified;
      m_nativeStyle = (NativeStyle)reader.ReadEnum("NativeStyle", typeof(NativeStyle), out modified);
      reader.Read("Name", ref m_styleName);
    }
    void IPersistable.Save(IPersistWriter writer) {
      UpdateDefaultStyle();
      writer.WriteEnum("NativeStyle", m_nativeStyle == null ? (ulong)NativeStyle.Circle : (ulong)(NativeStyle)m_nativeStyle, typeof(NativeStyle));
      writer.Write("Name", m_styleName);
    }

    #region public override int GetHashCode()
    /// <summary>
    /// Returns a hash code for this instance.
    /// </summary>
    public override int GetHashCode() { return Name.GetHashCode(); }
    #endregion

    #region public static explicit operator string(DecimalDotStyle style)
    /// <summary>
    /// Explicitly converts the <see cref="DecimalDotStyle"/> to a string value.
    /// </summary>
    /// <param name="style">The <see cref="DecimalDotStyle"/> to convert to a string.</param>
    /// <returns>The converted <see cref="DecimalDotStyle"/>.</returns>
    public static explicit operator string(DecimalDotStyle style) { return style.Name; }
    #endregion

    #region public static implicit operator DecimalDotStyle(string styleName)
    /// <summary>
    /// Implicitly converts the string value to a <see cref="DecimalDotStyle"/> instance.
    /// </summary>
    /// <param name="styleName">The string to convert to a <see cref="DecimalDotStyle"/>.</param>
    /// <returns>The converted string.</returns>
    public static implicit operator DecimalDotStyle(string styleName) { return new DecimalDotStyle(styleName); }
    #endregion

    #region public override bool Equals(object obj)
    /// <summary>
    /// Returns a value indicating whether the two objects are the same.
    /// </summary>
    /// <param name="obj">An object to compare.</param>
    /// <returns>true if the two objects are the same; otherwise, false.</returns>
    public override bool Equals(object obj) {
      // A string is compared with the stored name as is; it is not parsed, so an invalid name
      // yields false instead of throwing.
      if (obj is string)
        return Name == (string)obj;
      if (obj is DecimalDotStyle)
        return Name == ((DecimalDotStyle)obj).Name;

      return false;
    }
    #endregion

    #region public override string ToString()
    /// <summary>
    /// Returns the string representation of this instance.
    /// </summary>
    /// <returns>The string representation of this instance.</returns>
    public override string ToString() { return Name; }
    #endregion

    #region int IComparable.CompareTo(object obj)
    /// <summary>
    /// Compares this instance with the specified object.
    /// </summary>
    /// <param name="obj">An object to comare with this instance.</param>
    int IComparable.CompareTo(object obj) {
      // This is a culture-sensitive comparison, unlike the ordinal ==. A non-string argument makes
      // String.CompareTo throw ArgumentException, and null sorts before every style.
      if (obj is DecimalDotStyle)
        return Name.CompareTo(((DecimalDotStyle)obj).Name);
      else return Name.CompareTo(obj);
    }
    #endregion
  }
  #endregion
}
